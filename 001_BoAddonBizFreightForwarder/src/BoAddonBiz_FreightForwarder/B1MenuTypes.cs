using SAPbouiCOM;
using SAPbobsCOM;
using SAPBoAddon.B1AddonBase;
using SAPBoAddon;
namespace BoAddonBiz_FreightForwarder
{
     /// <summary>
     /// Menu UIDs of this add-on, added to the base list. Only the string values matter at run
     /// time, and several differ from their constant names. The approval ones drop FF_ and shorten
     /// Templates to Tem, business operations become BusinessOpera, and their finds become BOFind.
     /// Copy a value; never rebuild it from the name. ado_PELVIVIO_FF_FEEScenario also serves as a
     /// form type and as the stem of its .srf file name, so changing a value can break more than a
     /// menu.
     /// </summary>
     class B1MenuTypes:SAPBoAddon.B1AddonBase.B1MenuUIDs
    {
        /// <summary>
        /// These are SAP Business One's own menu UIDs for Find, Add and record navigation. The
        /// platform fixes these numbers, so they must stay as they are. By number the order is Next
        /// 1288, Previous 1289, First 1290, Last 1291, not the order listed here.
        /// </summary>
        public const string ado_SYS_Find = "1281";
        public const string ado_SYS_Add = "1282";
        public const string ado_SYS_First = "1290";
        public const string ado_SYS_Next = "1288";
        public const string ado_SYS_Previous = "1289";
        public const string ado_SYS_Last = "1291";
        /// <summary>
        /// 样本
        /// </summary>
        public const string ado_Sample = "PELVIVIO_Sample";
        /// <summary>
        /// 合同主界面
        /// </summary>
        public const string ado_PELVIVIO_FF_Contract_Main = "PELVIVIO_FF_Contract_Main";
        /// <summary>
        /// 合同
        /// </summary>
        public const string ado_PELVIVIO_FF_Contract = "PELVIVIO_FF_Contract";
        /// <summary>
        /// 费用方案主界面
        /// </summary>
        public const string ado_PELVIVIO_FF_FEEScenario_Main = "PELVIVIO_FF_FEEScenario_Main";
        /// <summary>
        /// 费用方案
        /// </summary>
        public const string ado_PELVIVIO_FF_FEEScenario = "PELVIVIO_FF_FEEScenario";
        /// <summary>
        /// 基础数据的主菜单
        /// </summary>
        public const string ado_PELVIVIO_MasterData_Main = "PELVIVIO_MasterData_Main";
        /// <summary>
        /// 危险货物等级
        /// </summary>
        public const string ado_PELVIVIO_FF_Dangerous = "PELVIVIO_FF_Dangerous";
        /// <summary>
        /// 运输温度
        /// </summary>
        public const string ado_PELVIVIO_FF_ConditionTemp = "PELVIVIO_FF_ConditionTemp";
        /// <summary>
        /// 国家地区码头
        /// </summary>
        public const string ado_PELVIVIO_FF_Port = "PELVIVIO_FF_Port";
        /// <summary>
        /// 仓管员
        /// </summary>
        public const string ado_PELVIVIO_FF_CargoManager = "PELVIVIO_FF_CargoManager";
        /// <summary>
        /// 仓库
        /// </summary>
        public const string ado_PELVIVIO_FF_Storage = "PELVIVIO_FF_Storage";
        /// <summary>
        /// 订单编号
        /// </summary>
        public const string ado_PELVIVIO_FF_OrderNumber = "PELVIVIO_FF_OrderNumber";
        /// <summary>
        /// 审批阶段
        /// </summary>
        public const string ado_PELVIVIO_FF_ApprovalStages = "PELVIVIO_ApprovalStages";
        /// <summary>
        /// 审批模版
        /// </summary>
        public const string ado_PELVIVIO_FF_ApprovalTemplates = "PELVIVIO_ApprovalTem";
        /// <summary>
        /// 空运订单主界面
        /// </summary>
        public const string ado_PELVIVIO_AirOrder_Main = "PELVIVIO_FF_AirOrder_Main";
        /// <summary>
        /// 空运订单
        /// </summary>
        public const string ado_PELVIVIO_AirOrder = "PELVIVIO_FF_AirOrder";
        /// <summary>
        /// 使用空运单号
        /// </summary>
        public const string ado_PELVIVIO_FF_AirOrderUsed = "PELVIVIO_FF_AirOrderUsed";
        /// <summary>
        /// 货代贸易订单
        /// </summary>
        public const string ado_PELVIVIO_FF_OrderMain = "PELVIVIO_FF_OrderMain";
        /// <summary>
        /// 报价单
        /// </summary>
        public const string ado_PELVIVIO_FF_Quote = "PELVIVIO_FF_Quote";
        /// <summary>
        /// 托运单
        /// </summary>
        public const string ado_PELVIVIO_FF_Delegate = "PELVIVIO_FF_Delegate";
        /// <summary>
        /// 业务
        /// </summary>
        public const string ado_PELVIVIO_FF_BusinessOperation = "PELVIVIO_FF_BusinessOpera";
        /// <summary>
        /// 投保
        /// </summary>
        public const string ado_PELVIVIO_FF_Insure = "PELVIVIO_FF_Insure";
        /// <summary>
        /// 报关申请
        /// </summary>
        public const string ado_PELVIVIO_FF_ApplyCustoms = "PELVIVIO_FF_ApplyCustoms";
        /// <summary>
        /// 出库单
        /// </summary>
        public const string ado_PELVIVIO_FF_SurveyList = "PELVIVIO_FF_SurveyList";
        /// <summary>
        /// 报关
        /// </summary>
        public const string ado_PELVIVIO_FF_BJSClearCustoms = "PELVIVIO_FF_Clearance_BJS";
        /// <summary>
        /// Find entry for the clearance form: the same value with Find appended. The application
        /// and warehouse-in entries below follow the same pattern.
        /// </summary>
        public const string ado_PELVIVIO_FF_BJSClearCustomsFind = "PELVIVIO_FF_Clearance_BJSFind";
        /// <summary>
        /// 报检申请
        /// </summary>
        public const string ado_PELVIVIO_FF_BJSApplyCustoms = "PELVIVIO_FF_ApplyCustoms_BJS";
        public const string ado_PELVIVIO_FF_BJSApplyCustomsFind = "PELVIVIO_FF_ApplyCustoms_BJSFind";
        /// <summary>
        /// 进仓单
        /// </summary>
        public const string ado_PELVIVIO_FF_BJSWarehouse_IN = "PELVIVIO_FF_Storage_In_BJS";
        public const string ado_PELVIVIO_FF_BJSWarehouse_INFind = "PELVIVIO_FF_Storage_In_BJSFind";
        /// <summary>
        /// 出舱单
        /// </summary>
        public const string ado_PELVIVIO_FF_BJSWarehouse_OUT = "PELVIVIO_FF_Storage_Out_BJS";
        /// <summary>
        /// 服务代理贸易订单
        /// </summary>
        public const string ado_PELVIVIO_SE_OrderMain = "PELVIVIO_SE_OrderMain";
        /// <summary>
        /// 报价单
        /// </summary>
        public const string ado_PELVIVIO_SE_Quote = "PELVIVIO_SE_Quote";
        /// <summary>
        /// 销售订单
        /// </summary>
        public const string ado_PELVIVIO_SE_SalesOrder = "PELVIVIO_SE_SalesOrder";
        /// <summary>
        /// 委办单
        /// </summary>
        public const string ado_PELVIVIO_SE_Delegate = "PELVIVIO_SE_Delegate";
        /// <summary>
        /// 业务
        /// </summary>
        public const string ado_PELVIVIO_SE_BusinessOpera = "PELVIVIO_SE_BusinessOpera";
        /// <summary>
        /// 国际运输贸易订单
        /// </summary>
        public const string ado_PELVIVIO_LN_OrderMain = "PELVIVIO_LN_OrderMain";
        /// <summary>
        /// 报价单
        /// </summary>
        public const string ado_PELVIVIO_LN_Quote = "PELVIVIO_LN_Quote";
        /// <summary>
        /// 销售订单
        /// </summary>
        public const string ado_PELVIVIO_FF_SalesOrder = "PELVIVIO_FF_SalesOrder";
        /// <summary>
        /// Sales order for the LN line. The summary above belongs to the FF constant only.
        /// </summary>
        public const string ado_PELVIVIO_LN_SalesOrder = "PELVIVIO_LN_SalesOrder";
        /// <summary>
        /// 运输单
        /// </summary>
        public const string ado_PELVIVIO_LN_Delegate = "PELVIVIO_LN_Delegate";
        /// <summary>
        /// 业务
        /// </summary>
        public const string ado_PELVIVIO_LN_BusinessOperation = "PELVIVIO_LN_BusinessOpera";
        /// <summary>
        /// 其他订单
        /// </summary>
        public const string ado_PELVIVIO_OR_OrderMain = "PELVIVIO_OR_OrderMain";
        /// <summary>
        /// 业务
        /// </summary>
        public const string ado_PELVIVIO_OR_BusinessOperation = "PELVIVIO_OR_BusinessOpera";
        /// <summary>
        /// 费用结算
        /// </summary>
        public const string ado_PELVIVIO_FF_Cost = "PELVIVIO_FF_Cost";
        /// <summary>
        /// 生成费用
        /// </summary>
        public const string ado_PELVIVIO_FF_CreateCost = "PELVIVIO_FF_CreateCost";
        /// <summary>
        /// 生成凭证
        /// </summary>
        public const string ado_PELVIVIO_FF_CreateVoucher = "PELVIVIO_FF_CreateVoucher";
        /// <summary>
        /// 付款
        /// </summary>
        public const string ado_PELVIVIO_FF_Pay = "PELVIVIO_FF_Pay";
        /// <summary>
        /// 费用票明细
        /// </summary>
        public const string ado_PELVIVIO_SC_FeeItemSearch = "PELVIVIO_SC_FeeItemSearch";
        /// <summary>
        /// 费用确费
        /// </summary>
        public const string ado_PELVIVIO_SC_ConfirmBills = "PELVIVIO_SC_ConfirmBills";
        /// <summary>
        /// 已出发票
        /// </summary>
        public const string ado_PELVIVIO_SC_Invoice = "PELVIVIO_SC_Invoice";

        /// <summary>
        /// General find entry, separate from the per-document Find constants that follow.
        /// </summary>
        public const string ado_PELVIVIO_Find = "PELVIVIO_Find";
        /// <summary>
        /// 货代报价单查找
        /// </summary>
        public const string ado_PELVIVIO_FF_QuoteFind = "PELVIVIO_FF_QuoteFind";
        /// <summary>
        /// 服务代理报价单
        /// </summary>
        public const string ado_PELVIVIO_SE_QuoteFind = "PELVIVIO_SE_QuoteFind";
        /// <summary>
        /// 国际运输报价单
        /// </summary>
        public const string ado_PELVIVIO_LN_QuoteFind = "PELVIVIO_LN_QuoteFind";
        /// <summary>
        /// Find entries per document and line. Each value is its document's value plus Find, except
        /// the business-operation ones below.
        /// </summary>
        public const string ado_PELVIVIO_FF_SalesOrderFind = "PELVIVIO_FF_SalesOrderFind";
        public const string ado_PELVIVIO_SE_SalesOrderFind = "PELVIVIO_SE_SalesOrderFind";
        public const string ado_PELVIVIO_LN_SalesOrderFind = "PELVIVIO_LN_SalesOrderFind";
        public const string ado_PELVIVIO_FF_DelegateFind = "PELVIVIO_FF_DelegateFind";
        public const string ado_PELVIVIO_SE_DelegateFind = "PELVIVIO_SE_DelegateFind";
        public const string ado_PELVIVIO_LN_DelegateFind = "PELVIVIO_LN_DelegateFind";
        /// <summary>
        /// Business-operation finds use the short BOFind suffix, not BusinessOpera plus Find, so
        /// PELVIVIO_FF_BusinessOperaFind matches none of these.
        /// </summary>
        public const string ado_PELVIVIO_FF_BusinessOperationFind = "PELVIVIO_FF_BOFind";
        public const string ado_PELVIVIO_SE_BusinessOperationFind = "PELVIVIO_SE_BOFind";
        public const string ado_PELVIVIO_LN_BusinessOperationFind = "PELVIVIO_LN_BOFind";
        /// <summary>
        /// OR has only a business-operation find; this class declares no OR quote, sales order or
        /// delegate constant.
        /// </summary>
        public const string ado_PELVIVIO_OR_BusinessOperationFind = "PELVIVIO_OR_BOFind";
        /// <summary>
        /// 应收账单确认
        /// </summary>
        public const string ado_PELVIVIO_BillDraft_AR = "PELVIVIO_BillDraft_AR";
        /// <summary>
        /// 应付账单确认
        /// </summary>
        public const string ado_PELVIVIO_BillDraft_AP = "PELVIVIO_BillDraft_AP";
        /// <summary>
        /// 应收未开票
        /// </summary>
        public const string ado_PELVIVIO_OpenInvoiceAR  = "PELVIVIO_OpenInvoiceAR";
        /// <summary>
        /// 应付未收票
        /// </summary>
        public const string ado_PELVIVIO_OpenInvoiceAP = "PELVIVIO_OpenInvoiceAP";
        /// <summary>
        /// Finds for the open AR and AP lists, each the list entry's value plus Find.
        /// </summary>
        public const string ado_PELVIVIO_OpenInvoiceARFind = "PELVIVIO_OpenInvoiceARFind";
        public const string ado_PELVIVIO_OpenInvoiceAPFind = "PELVIVIO_OpenInvoiceAPFind";
        /// <summary>
        /// These two carry no line prefix and are distinct from ado_PELVIVIO_SC_Invoice, so the SC
        /// and unprefixed invoice entries must not be mixed up.
        /// </summary>
        public const string ado_PELVIVIO_InvoiceFind = "PELVIVIO_InvoiceFind";
        public const string ado_PELVIVIO_Invoice = "PELVIVIO_Invoice";
    }
}
