Namespace B1AddonBase
    ''' <summary>
    ''' Form type IDs held as strings. sys_ entries are numeric built-in IDs, and ado_ entries are
    ''' text IDs, not built-in ones.
    ''' </summary>
    Public Class B1FormTypes

        ''' <summary>
        ''' Public Const values are copied into every assembly that uses them when that assembly is
        ''' compiled, so changing a value here needs those callers rebuilt too.
        ''' </summary>
        Public Const sys_MessageView As String = "198"

        ''' <summary>
        ''' Batch and serial selection have separate IDs, so code written for one of these forms
        ''' does not match the other.
        ''' </summary>
        Public Const sys_BatchNumSelection As String = "42"
        Public Const sys_SerialNumSelection As String = "25"

        '销售单
        Public Const sys_Sales_Quotation As String = "149"
        Public Const sys_Sales_Order As String = "139"
        Public Const sys_Delivery As String = "140"
        Public Const sys_Sale_Return As String = "180"
        ''' <summary>
        ''' The IDs in a group are neither contiguous nor in order (133, 65300, 179, 60091), so each
        ''' must be matched on its own; no numeric range covers a group.
        ''' </summary>
        Public Const sys_AR_Down_Payment_Request As String = "65308"
        Public Const sys_AR_Invoice As String = "133"
        Public Const sys_AR_Down_Payment_Invoice As String = "65300"
        Public Const sys_AR_Credit_Memo As String = "179"
        ''' <summary>
        ''' These two reserve invoice entries differ by one (60091 and 60090), so they are easy to
        ''' swap when editing.
        ''' </summary>
        Public Const sys_AR_Reserve_Invoice As String = "60091"
        Public Const sys_AR_Reserve_InvoiceAndPay As String = "60090"
        Public Const sys_Landed_Costs As String = "992"
        '采购
        Public Const sys_Purchase_Order As String = "142"
        Public Const sys_Goods_Receipt_PO As String = "143"
        Public Const sys_Goods_Return As String = "182"
        Public Const sys_AP_Down_Payment_Request As String = "65309"
        Public Const sys_AP_Invoice As String = "141"
        Public Const sys_AP_Credit_Memo As String = "181"
        Public Const sys_AP_Reserve_Invoice As String = "60092"
        '主数据
        Public Const sys_BusinessPartnerMasterData As String = "134"
        '活动
        Public Const sys_Activity As String = "651"
        '资金
        Public Const sys_IncomingPayments As String = "170"
        ''' <summary>
        ''' The deposit variants 606, 612 and 614 are each a separate form type, and a check for one
        ''' misses the others.
        ''' </summary>
        Public Const sys_Deposit As String = "606"
        Public Const sys_Postdated_Check_Deposit As String = "612"
        Public Const sys_Postdated_Credit_Voucher_Deposit As String = "614"
        Public Const sys_Outgoing_Payments As String = "426"
        Public Const sys_Checks_for_Payment As String = "854"
        Public Const sys_Bill_of_Exchange_Transactions As String = "60052"
        Public Const sys_Bill_of_Exchange_Receivables As String = "60053"
        Public Const sys_Bill_of_Exchange_Payables As String = "60056"

        '物料定义
        Public Const sys_MasterItem As String = "150"
        '库存
        Public Const sys_Goods_Receipt As String = "721"
        Public Const sys_Goods_Issue As String = "720"
        Public Const sys_Inventory_Transfer As String = "940"
        Public Const sys_CheckUpAccount As String = "902"
        Public Const sys_Bill_of_Materials As String = "672"
        ''' <summary>
        ''' Listing order doesn't follow value order here: receipt is 65214 and issue is 65213.
        ''' </summary>
        Public Const sys_Production_Order As String = "65211"
        Public Const sys_Receipt_from_Production As String = "65214"
        Public Const sys_Issue_for_Production As String = "65213"
        '批次序列号  
        Public Const sys_Item_Batch As String = "41"

        ''' <summary>
        ''' .NET string comparison is case-sensitive by default. These upper-case values therefore
        ''' differ from the mixed-case menu IDs of the same names in B1MenuUIDs.
        ''' </summary>
        Public Const ado_Authorisation As String = "PELVIVIO_AU_AUTS"
        ''' <summary>
        ''' Every ado_ value starts with the same upper-case prefix. ado_SetPassword keeps mixed
        ''' case after it, so it has to be compared in exactly that case.
        ''' </summary>
        Public Const ado_Authorisation_TARGET As String = "PELVIVIO_AU_TARGET"
        Public Const ado_Printer As String = "PELVIVIO_PT_PRINTER"
        Public Const ado_RptViewer As String = "PELVIVIO_PT_RPTVIEWER"
        Public Const ado_PrinterManage As String = "PELVIVIO_PT_MANAGE"
        Public Const ado_FormTypes As String = "PELVIVIO_FORMTYPE"
        Public Const ado_SetPassword As String = "PELVIVIO_SetPassword"
        Public Const ado_SYS_AboutAddon As String = "PELVIVIO_SYS_ABOUT"
    End Class
End Namespace
