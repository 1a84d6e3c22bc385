namespace SAPbouiCOM {
    using System;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// The values are the form object codes, and they are unordered and sparse. fo_None is -1,
    /// fo_UserDefinedObject is 0, and for example sales order is 17 and A/R invoice is 13, so only
    /// these exact numbers identify a form. Several labels differ from their names: fo_Receipt is
    /// incoming payment and fo_ContactWithCustAndVend is contact persons. Never derive a code by
    /// arithmetic or by position in the list.
    /// </summary>
    [Guid("52D5D04F-658C-475F-A88C-868B66CD6A59")]
    [TypeIdentifier("6048236a-956d-498d-a6f1-9c81c13ab6e8", "SAPbouiCOM.BoFormObjectEnum")]
    public enum BoFormObjectEnum {
        
        /// <summary>
        /// No specific object
        /// </summary>
        fo_None = -1,
        
        /// <summary>
        /// User defined object
        /// </summary>
        fo_UserDefinedObject = 0,
        
        /// <summary>
        /// Chart of accounts
        /// </summary>
        fo_GLAccounts = 1,
        
        /// <summary>
        /// Business partner master data
        /// </summary>
        fo_BusinessPartner = 2,
        
        /// <summary>
        /// Items master data
        /// </summary>
        fo_Items = 4,
        
        /// <summary>
        /// Sales employees master data
        /// </summary>
        fo_SalesEmployee = 53,
        
        /// <summary>
        /// Transaction templates
        /// </summary>
        fo_TransactionTemplates = 55,
        
        /// <summary>
        /// Journal Postings
        /// </summary>
        fo_JournalPosting = 30,
        
        /// <summary>
        /// Loading factor
        /// </summary>
        fo_LoadingFactors = 62,
        
        /// <summary>
        /// Recurring transactions
        /// </summary>
        fo_RecurringTransactions = 34,
        
        /// <summary>
        /// Product tree
        /// </summary>
        fo_ProductTree = 66,
        
        /// <summary>
        /// Check for payment
        /// </summary>
        fo_CheckForPayment = 57,
        
        /// <summary>
        /// Payment terms master data
        /// </summary>
        fo_PaymentTermsTypes = 40,
        
        /// <summary>
        /// Deposit
        /// </summary>
        fo_Deposit = 25,
        
        /// <summary>
        /// Warehouses master data
        /// </summary>
        fo_Warehouses = 64,
        
        /// <summary>
        /// Import file
        /// </summary>
        fo_ImportFile = 69,
        
        /// <summary>
        /// Sales tax codes
        /// </summary>
        fo_SalesTaxCodes = 128,
        
        /// <summary>
        /// Due dates analysis
        /// </summary>
        fo_DueDates = 71,
        
        /// <summary>
        /// User defaults
        /// </summary>
        fo_UserDefaults = 93,
        
        /// <summary>
        /// Financial periods
        /// </summary>
        fo_FinancePeriod = 111,
        
        /// <summary>
        /// Sales opportunity
        /// </summary>
        fo_SalesOpportunity = 97,
        
        /// <summary>
        /// Purchase confirmation level
        /// </summary>
        fo_ConfirmationLevel = 120,
        
        /// <summary>
        /// Purchase confirmation template
        /// </summary>
        fo_ConfirmationTemplates = 121,
        
        /// <summary>
        /// Goods issue
        /// </summary>
        fo_GoodsIssue = 60,
        
        /// <summary>
        /// Goods receipt
        /// </summary>
        fo_GoodsReceipt = 59,
        
        /// <summary>
        /// Project codes
        /// </summary>
        fo_ProjectCodes = 63,
        
        /// <summary>
        /// Contact persons
        /// </summary>
        fo_ContactWithCustAndVend = 33,
        
        /// <summary>
        /// Journal vouchers
        /// </summary>
        fo_JournalVoucher = 28,
        
        /// <summary>
        /// Vendor payment
        /// </summary>
        fo_VendorPayment = 46,
        
        /// <summary>
        /// Incoming payment
        /// </summary>
        fo_Receipt = 24,
        
        /// <summary>
        /// Quotation document
        /// </summary>
        fo_Quotation = 23,
        
        /// <summary>
        /// Sales order
        /// </summary>
        fo_Order = 17,
        
        /// <summary>
        /// Delivery notes
        /// </summary>
        fo_DeliveryNotes = 15,
        
        /// <summary>
        /// Delivery Notes return
        /// </summary>
        fo_DeliveryNotesReturns = 16,
        
        /// <summary>
        /// Sales - A/R Invoice
        /// </summary>
        fo_Invoice = 13,
        
        /// <summary>
        /// Sales - A/R Invoice Credit memo
        /// </summary>
        fo_InvoiceCreditMemo = 14,
        
        /// <summary>
        /// Purchase order
        /// </summary>
        fo_PurchaseOrder = 22,
        
        /// <summary>
        /// Goods Receipt PO
        /// </summary>
        fo_GoodsReceiptPO = 20,
        
        /// <summary>
        /// Goods Returns
        /// </summary>
        fo_GoodsReturns = 21,
        
        /// <summary>
        /// Purchasing - A/P Invoice
        /// </summary>
        fo_PurchaseInvoice = 18,
        
        /// <summary>
        /// Purchasing - A/P Invoice Credit memo
        /// </summary>
        fo_PurchaseInvoiceCreditMemo = 19,
        
        /// <summary>
        /// Stock transfers
        /// </summary>
        fo_StockTransfers = 67,
        
        /// <summary>
        /// Work instructions
        /// </summary>
        fo_WorkInstructions = 68,
        
        /// <summary>
        /// Special prices
        /// </summary>
        fo_SpecialPrices = 7,
        
        /// <summary>
        /// Serial numbers
        /// </summary>
        fo_SerialNumbersForItems = 94,
        
        /// <summary>
        /// Batch numbers
        /// </summary>
        fo_ItemBatchNumbers = 106,
        
        /// <summary>
        /// Tax Indicator
        /// </summary>
        fo_Indicator = 138,
        
        /// <summary>
        /// Cash discounts
        /// </summary>
        fo_CashDiscount = 133,
        
        /// <summary>
        /// Shipping types
        /// </summary>
        fo_DeliveryTypes = 49,
        
        /// <summary>
        /// VAT codes
        /// </summary>
        fo_VatGroup = 5,
        
        /// <summary>
        /// Default VAT type definition
        /// </summary>
        fo_VatIndicator = 135,
        
        /// <summary>
        /// Goods Shipment
        /// </summary>
        fo_GoodsShipment = 139,
        
        /// <summary>
        /// Expenses types
        /// </summary>
        fo_ExpensesDefinition = 125,
        
        /// <summary>
        /// Credit cards
        /// </summary>
        fo_CreditCards = 36,
        
        /// <summary>
        /// Central bank indicator
        /// </summary>
        fo_CentralBankIndicator = 161,
        
        /// <summary>
        /// BPs bank account
        /// </summary>
        fo_BPBankAccount = 187,
        
        /// <summary>
        /// Discount codes master data
        /// </summary>
        fo_DiscountCodes = 3,
        
        /// <summary>
        /// Payment block refence definitions
        /// </summary>
        fo_PaymentBlock = 159,
        
        /// <summary>
        /// Agent (Person)
        /// </summary>
        fo_AgentPerson = 177,
        
        /// <summary>
        /// Period indicator
        /// </summary>
        fo_PeriodIndicator = 184,
        
        /// <summary>
        /// Holidays table definitions
        /// </summary>
        fo_HolidaysTable = 186,
        
        /// <summary>
        /// Employee
        /// </summary>
        fo_Employee = 171,
        
        /// <summary>
        /// Predefined texts
        /// </summary>
        fo_PredefinedText = 215,
        
        /// <summary>
        /// Territory Definitions
        /// </summary>
        fo_Territory = 200,
        
        /// <summary>
        /// Users
        /// </summary>
        fo_User = 12,
        
        /// <summary>
        /// Production Order
        /// </summary>
        fo_ProductionOrder = 202,
        
        /// <summary>
        /// Bills of exchange
        /// </summary>
        fo_BillOfExchange = 181,
        
        /// <summary>
        /// Bills of exchange transaction
        /// </summary>
        fo_BillOfExchangeTransaction = 182,
        
        /// <summary>
        /// Address Format
        /// </summary>
        fo_AddressFormat = 131,
        
        /// <summary>
        /// Payment media
        /// </summary>
        fo_FileFormat = 183,
        
        /// <summary>
        /// Stock revaluation
        /// </summary>
        fo_StockRevaluation = 162,
        
        /// <summary>
        /// Picking list
        /// </summary>
        fo_PickList = 156,
        
        /// <summary>
        /// Dunning terms
        /// </summary>
        fo_DunningTerms = 196,
        
        /// <summary>
        /// Service contracts
        /// </summary>
        fo_ServiceContract = 190,
        
        /// <summary>
        /// Service contracts code templates
        /// </summary>
        fo_ContractTemplete = 170,
        
        /// <summary>
        /// Installed Base
        /// </summary>
        fo_InstallBase = 176,
        
        /// <summary>
        /// Service calls
        /// </summary>
        fo_ServiceCall = 191,
        
        /// <summary>
        /// Solution callid
        /// </summary>
        fo_ServiceCallSolution = 189,
        
        /// <summary>
        /// Item groups master data
        /// </summary>
        fo_ItemGroups = 52,
        
        /// <summary>
        /// sales forecast
        /// </summary>
        fo_SalesForecast = 198,
        
        /// <summary>
        /// Payment method
        /// </summary>
        fo_PaymentMethod = 147,
        
        /// <summary>
        /// Withholding tax group setup
        /// </summary>
        fo_WithHoldingTax = 178,
        
        /// <summary>
        /// Budget systems setup
        /// </summary>
        fo_BudgetSystem = 78,
        
        /// <summary>
        /// Predated Deposit
        /// </summary>
        fo_PredatedDeposit = 76,
        
        /// <summary>
        /// Purchasing conf.
        /// </summary>
        fo_ConfirmationDocumnets = 122,
    }
}
