/*
 * Holds the string codes that identify this add-in's forms and user-defined objects, one constant
 * per form. Form classes pass a constant to the ControlB1Form attribute, to FormSetting.FormType
 * in FormInfoSetting and to ThisObjectCode. That way one constant ties a class, its layout file
 * and its object together, and changing a value re-points every such use at once. Being const,
 * each value is copied into the code that uses it when that code is compiled. A value is not
 * always the member name minus its "ado_" prefix: ado_PELVIVIO_FF_BusinessOperation holds
 * "PELVIVIO_FF_BusinessOpera", and the clearance and delivery members end in "_Clearance" and
 * "_Deliver".
 */
namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// Derives from the library's B1FormTypes, so code in this namespace that writes B1FormTypes.X
    /// reaches both the constants declared here and those inherited from the base class. With no
    /// access modifier the class is internal and usable only within this assembly. Two members here
    /// share one string: ado_PELVIVIO_SE_Declaration holds the same value as
    /// ado_PELVIVIO_SE_ApplyCustoms, so both name the same form type.
    /// </summary>
    class B1FormTypes : SAPBoAddon.B1AddonBase.B1FormTypes
    {
        //示例
        public const string ado_Sample  = "PELVIVIO_Sample";
        //合同
        public const string ado_PELVIVIO_FF_Contract  = "PELVIVIO_FF_Contract";
        //费用方案
        public const string ado_PELVIVIO_FF_FEEScenario = "PELVIVIO_FF_FEEScenario";
        //危险品
        public const string ado_PELVIVIO_FF_Dangerous = "PELVIVIO_FF_Dangerous";
        //温度管理
        public const string ado_PELVIVIO_FF_ConditionTemp = "PELVIVIO_FF_ConditionTemp";
        //港口
        public const string ado_PELVIVIO_FF_Port = "PELVIVIO_FF_Port";
        //保关口岸
        public const string ado_PELVIVIO_FF_CustomsCargo = "PELVIVIO_FF_CustomsCargo";
        //海关仓库
        public const string ado_PELVIVIO_FF_Warehouse = "PELVIVIO_FF_Warehouse";
        //主营业务订单
        public const string ado_PELVIVIO_FF_SalesOrder = "PELVIVIO_FF_SalesOrder";
        //海运业务订单
        public const string ado_PELVIVIO_SE_SalesOrder = "PELVIVIO_SE_SalesOrder";
        //陆运业务订单
        public const string ado_PELVIVIO_LN_SalesOrder = "PELVIVIO_LN_SalesOrder";
        //主营货物保险
        public const string ado_PELVIVIO_FF_Insure = "PELVIVIO_FF_Insure";
        //海运货物保险
        public const string ado_PELVIVIO_SE_Insure = "PELVIVIO_SE_Insure";
        //陆运货物保险
        public const string ado_PELVIVIO_LN_Insure = "PELVIVIO_LN_Insure";
        //主营外包报价
        public const string ado_PELVIVIO_FF_Quote = "PELVIVIO_FF_Quote";
        //海运外包报价
        public const string ado_PELVIVIO_SE_Quote = "PELVIVIO_SE_Quote";
        //陆运外包报价
        public const string ado_PELVIVIO_LN_Quote = "PELVIVIO_LN_Quote";
        //主营外包委托书
        public const string ado_PELVIVIO_FF_Delegate = "PELVIVIO_FF_Delegate";
        //海运外包委托书
        public const string ado_PELVIVIO_SE_Delegate = "PELVIVIO_SE_Delegate";
        //陆运外包委托书
        public const string ado_PELVIVIO_LN_Delegate = "PELVIVIO_LN_Delegate";
        //主营货物备案
        public const string ado_PELVIVIO_FF_CargoInfo = "PELVIVIO_FF_CargoInfo";
        //主营申报
        public const string ado_PELVIVIO_FF_ApplyCustoms = "PELVIVIO_FF_ApplyCustoms";
        //海运申报
        public const string ado_PELVIVIO_SE_ApplyCustoms = "PELVIVIO_SE_ApplyCustoms";
        //陆运申报
        public const string ado_PELVIVIO_LN_ApplyCustoms = "PELVIVIO_LN_ApplyCustoms";
        //主营作业单
        public const string ado_PELVIVIO_FF_BusinessOperation = "PELVIVIO_FF_BusinessOpera";
        //海运作业单
        public const string ado_PELVIVIO_SE_BusinessOperation = "PELVIVIO_SE_BusinessOpera";
        //陆运作业单
        public const string ado_PELVIVIO_LN_BusinessOperation = "PELVIVIO_LN_BusinessOpera";
        //海运返空作业单
        public const string ado_PELVIVIO_OR_BusinessOperation = "PELVIVIO_OR_BusinessOpera";
        //主营录入成本
        public const string ado_PELVIVIO_FF_CreateCost = "PELVIVIO_FF_CreateCost";
        //主营成本清单
        public const string ado_PELVIVIO_FF_CreateCostList = "PELVIVIO_FF_CreateCostList";
        //主营录入账单
        public const string ado_PELVIVIO_FF_CreateVoucher = "PELVIVIO_FF_CreateVoucher";
        //主营账单清单
        public const string ado_PELVIVIO_FF_CreateVoucherList = "PELVIVIO_FF_CreateVoucherList";
        //主营出纳
        public const string ado_PELVIVIO_FF_Pay = "PELVIVIO_FF_Pay";
        //主营报关
        public const string ado_PELVIVIO_FF_CustomsClearance = "PELVIVIO_FF_Clearance";
        //主营提货
        public const string ado_PELVIVIO_FF_Pickup = "PELVIVIO_FF_Pickup";
        //主营交货
        public const string ado_PELVIVIO_FF_Delivery = "PELVIVIO_FF_Deliver";
        //主营入库
        public const string ado_PELVIVIO_FF_Storage = "PELVIVIO_FF_Storage";
        //主营到港
        public const string ado_PELVIVIO_FF_ArrivePort = "PELVIVIO_FF_ArrivePort";
        //海运申报
        public const string ado_PELVIVIO_SE_Declaration = "PELVIVIO_SE_ApplyCustoms";
        //海运报关
        public const string ado_PELVIVIO_SE_CustomsClearance = "PELVIVIO_SE_Clearance";
        //海运提柜
        public const string ado_PELVIVIO_SE_Pickup = "PELVIVIO_SE_Pickup";
        //海运交柜
        public const string ado_PELVIVIO_SE_Delivery = "PELVIVIO_SE_Deliver";
        //海运入库
        public const string ado_PELVIVIO_SE_Storage = "PELVIVIO_SE_Storage";
        //海运到港
        public const string ado_PELVIVIO_SE_ArrivePort = "PELVIVIO_SE_ArrivePort";
        //海运装箱
        public const string ado_PELVIVIO_SE_Packing = "PELVIVIO_SE_Packing";
        //主营关检清单
        public const string ado_PELVIVIO_FF_SalesOrderList = "PELVIVIO_FF_SalesOrderList";
        //陆运报关
        public const string ado_PELVIVIO_LN_CustomsClearance = "PELVIVIO_LN_Clearance";
        //陆运提货
        public const string ado_PELVIVIO_LN_Pickup = "PELVIVIO_LN_Pickup";
        //陆运交货
        public const string ado_PELVIVIO_LN_Delivery = "PELVIVIO_LN_Deliver";
        //陆运入库
        public const string ado_PELVIVIO_LN_Storage = "PELVIVIO_LN_Storage";
        //陆运到港
        public const string ado_PELVIVIO_LN_ArrivePort = "PELVIVIO_LN_ArrivePort";
        //外发清单
        public const string ado_PELVIVIO_FF_DelegateList = "PELVIVIO_FF_DelegateList";
        //业务作业单子表
        public const string ado_PELVIVIO_FF_BusinessOpreationSonList = "PELVIVIO_FF_BOSonList";
        //订舱信息
        public const string ado_PELVIVIO_FF_AirOrder = "PELVIVIO_FF_AirOrder";
        //订舱使用记录
        public const string ado_PELVIVIO_FF_AirOrderUsed = "PELVIVIO_FF_AirOrderUsed";
        //自编单号记录
        public const string ado_PELVIVIO_FF_OrderNumber = "PELVIVIO_FF_OrderNumber";
        //自编单号规则管理
        public const string ado_PELVIVIO_FF_NumberRule = "PELVIVIO_FF_NumberRule";
        //调查表
        public const string ado_PELVIVIO_FF_SurveyList = "PELVIVIO_FF_SurveyList";
        //步骤标识
        public const string ado_PELVIVIO_FF_ApprovalStages = "PELVIVIO_ApprovalStages";
        //审批模板
        public const string ado_PELVIVIO_FF_ApprovalTemplates = "PELVIVIO_ApprovalTem";
        //审批进度
        public const string ado_PELVIVIO_FF_ApprovalStep = "PELVIVIO_ApprovalStep";
        //调查方案
        public const string ado_PELVIVIO_QS_SurveyProgram = "PELVIVIO_QS_SurveyProgram";
        //调查结果
        public const string ado_PELVIVIO_QS_SurveyResult = "PELVIVIO_QS_SurveyResult";


        /// <summary>
        /// For this constant and the four after it, the value is exactly the member name without
        /// its "ado_" prefix, so ado_PELVIVIO_SC_FeeItemSearch holds "PELVIVIO_SC_FeeItemSearch".
        /// </summary>
        public const string ado_PELVIVIO_SC_FeeItemSearch = "PELVIVIO_SC_FeeItemSearch";
        public const string ado_PELVIVIO_SC_ConfirmBills = "PELVIVIO_SC_ConfirmBills";
        /// <summary>
        /// The invoice codes carry no FF, SE or LN segment in either the name or the value, unlike
        /// the transport-specific codes above.
        /// </summary>
        public const string ado_PELVIVIO_Invoice = "PELVIVIO_Invoice";
        public const string ado_PELVIVIO_InvoiceList = "PELVIVIO_InvoiceList";
        public const string ado_PELVIVIO_FF_Message = "PELVIVIO_FF_Message";
        //异常预约
        public const string ado_PELVIVIO_SC_PriorList = "PELVIVIO_SC_PriorList";
        //单据关联
        public const string ado_PELVIVIO_BO_VoucherList = "PELVIVIO_BO_VoucherList";
        /// <summary>
        /// The object code is "PELVIVIO_Find", not the member name.
        /// </summary>
        public const string ado_PELVIVIO_ObjectFind = "PELVIVIO_Find";
        //入库
        public const string ado_PELVIVIO_SE_Container = "PELVIVIO_SE_Container";
        //打印方案
        public const string ado_PELVIVIO_PT_SelectedPrint = "PELVIVIO_SelectedPrint";
        //开票单
        public const string ado_PELVIVIO_BillDraft = "PELVIVIO_BillDraft";
        //业务发票
        public const string ado_PELVIVIO_OpenInvoiceAR = "PELVIVIO_OpenInvoiceAR";
        //费用发票
        public const string ado_PELVIVIO_OpenInvoiceAP = "PELVIVIO_OpenInvoiceAP";

        //报关(北京仓储)
        public const string ado_PELVIVIO_FF_BJSClearCustoms = "PELVIVIO_FF_Clearance_BJS";
        //申报(北京仓储)
        public const string ado_PELVIVIO_FF_BJSApplyCustoms = "PELVIVIO_FF_ApplyCustoms_BJS";
        //入库(北京仓储)
        public const string ado_PELVIVIO_FF_BJSWarehouse_IN = "PELVIVIO_FF_Storage_In_BJS";
        //出库
        public const string ado_PELVIVIO_FF_BJSWarehouse_OUT = "PELVIVIO_FF_Storage_Out_BJS";
        /// <summary>
        /// Unlike the other BJS members, this value keeps neither the FF segment nor a "_BJS"
        /// suffix. ado_PELVIVIO_FF_BJSDelivery resolves to "PELVIVIO_Delivery", and that exact
        /// string is what a form must use as its type.
        /// </summary>
        public const string ado_PELVIVIO_FF_BJSDelivery = "PELVIVIO_Delivery";
    }
}
