/*
 * Builds the module's menu tree and routes its clicks. AddMenuItems adds each popup before any
 * item under it, since every entry names its father. Top goes under 43520, and each group popup
 * goes under Top. Every entry is added at position -1 with no image. After the client acts on a
 * click, the handler picks one of three paths from the clicked uid alone. A uid ending in "Find"
 * opens the search form. A uid starting with the bill-draft type plus "_" opens that form with the
 * uid as KeyValue. Any other uid is opened as a form type of the same name.
 */
using SAPbouiCOM;
using SAPBoAddon;
using BoAddonBiz_FreightForwarder.ObjectFind;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// The module's menus under the client's Modules menu (43520): each entry opens the screen of
    /// the same form type, and each "…Find" entry opens the search of its document.
    /// </summary>
    class B1Menus_FreightForwarder : B1Menu
    {
        /// <summary>
        /// Uid of the root popup. Every group popup below is added with Top as its father.
        /// </summary>
        private const string Top = "PELVIVIO_FreightForwarder";

        public B1Menus_FreightForwarder()
        {
            // Subscribing in the constructor ties clicks on these menus to the handler for the
            // object's whole life.
            myMenuEvent += B1Menus_FreightForwarder_myMenuEvent;
        }

        /// <summary>
        /// Order matters here: a father popup has to exist before the entries that name it.
        /// </summary>
        protected override void AddMenuItems()
        {
            // 43520 is the client's Modules menu, so the whole tree hangs under it.
            Popup(Top, "货代", "43520");
            // Master data group. Its items follow and name this popup as father.
            Popup(B1MenuTypes.ado_PELVIVIO_MasterData_Main, "基础数据", Top);
            Item(B1MenuTypes.ado_PELVIVIO_FF_Dangerous, "危险货物等级", B1MenuTypes.ado_PELVIVIO_MasterData_Main);
            Item(B1MenuTypes.ado_PELVIVIO_FF_ConditionTemp, "运输温度", B1MenuTypes.ado_PELVIVIO_MasterData_Main);
            Item(B1MenuTypes.ado_PELVIVIO_FF_Port, "国家地区码头", B1MenuTypes.ado_PELVIVIO_MasterData_Main);
            Item(B1MenuTypes.ado_PELVIVIO_FF_Storage, "仓库", B1MenuTypes.ado_PELVIVIO_MasterData_Main);
            Item(B1MenuTypes.ado_PELVIVIO_FF_OrderNumber, "订单编号", B1MenuTypes.ado_PELVIVIO_MasterData_Main);
            // This entry uses a B1FormTypes constant as its uid. The handler's last branch opens
            // ShowForm(pVal.MenuUID), so for most entries the uid is the form type that opens.
            Item(B1FormTypes.ado_PELVIVIO_FF_CustomsCargo, "保关口岸", B1MenuTypes.ado_PELVIVIO_MasterData_Main);
            Item(B1MenuTypes.ado_PELVIVIO_FF_ApprovalStages, "审批阶段", B1MenuTypes.ado_PELVIVIO_MasterData_Main);
            Item(B1MenuTypes.ado_PELVIVIO_FF_ApprovalTemplates, "审批模版", B1MenuTypes.ado_PELVIVIO_MasterData_Main);
            // The survey program and survey result entries also use form-type constants as menu
            // uids.
            Item(B1FormTypes.ado_PELVIVIO_QS_SurveyProgram, "调查方案", B1MenuTypes.ado_PELVIVIO_MasterData_Main);
            Item(B1FormTypes.ado_PELVIVIO_QS_SurveyResult, "调查结果", B1MenuTypes.ado_PELVIVIO_MasterData_Main);
            // Each group popup comes just before its items, so every item's father already exists.
            Popup(B1MenuTypes.ado_PELVIVIO_FF_FEEScenario_Main, "费用方案", Top);
            Item(B1MenuTypes.ado_PELVIVIO_FF_FEEScenario, "费用方案", B1MenuTypes.ado_PELVIVIO_FF_FEEScenario_Main);
            Popup(B1MenuTypes.ado_PELVIVIO_AirOrder_Main, "空运订单", Top);
            Item(B1MenuTypes.ado_PELVIVIO_AirOrder, "空运订单", B1MenuTypes.ado_PELVIVIO_AirOrder_Main);
            Item(B1MenuTypes.ado_PELVIVIO_FF_AirOrderUsed, "使用空运单号", B1MenuTypes.ado_PELVIVIO_AirOrder_Main);
            Popup(B1MenuTypes.ado_PELVIVIO_FF_OrderMain, "货代贸易订单", Top);
            Item(B1MenuTypes.ado_PELVIVIO_FF_Quote, "报价单", B1MenuTypes.ado_PELVIVIO_FF_OrderMain);
            Item(B1MenuTypes.ado_PELVIVIO_FF_SalesOrder, "销售订单", B1MenuTypes.ado_PELVIVIO_FF_OrderMain);
            Item(B1MenuTypes.ado_PELVIVIO_FF_Delegate, "托运单", B1MenuTypes.ado_PELVIVIO_FF_OrderMain);
            Item(B1MenuTypes.ado_PELVIVIO_FF_BusinessOperation, "业务", B1MenuTypes.ado_PELVIVIO_FF_OrderMain);
            Item(B1MenuTypes.ado_PELVIVIO_FF_Insure, "投保", B1MenuTypes.ado_PELVIVIO_FF_OrderMain);
            Item(B1MenuTypes.ado_PELVIVIO_FF_SurveyList, "出库单", B1MenuTypes.ado_PELVIVIO_FF_OrderMain);
            Item(B1MenuTypes.ado_PELVIVIO_FF_BJSClearCustoms, "报关", B1MenuTypes.ado_PELVIVIO_FF_OrderMain);
            Item(B1MenuTypes.ado_PELVIVIO_FF_BJSApplyCustoms, "报检申请", B1MenuTypes.ado_PELVIVIO_FF_OrderMain);
            Item(B1MenuTypes.ado_PELVIVIO_FF_BJSWarehouse_IN, "进仓单", B1MenuTypes.ado_PELVIVIO_FF_OrderMain);
            Item(B1MenuTypes.ado_PELVIVIO_FF_BJSWarehouse_OUT, "出舱单", B1MenuTypes.ado_PELVIVIO_FF_OrderMain);
            Popup(B1MenuTypes.ado_PELVIVIO_SE_OrderMain, "服务代理贸易订单", Top);
            Item(B1MenuTypes.ado_PELVIVIO_SE_Quote, "报价单", B1MenuTypes.ado_PELVIVIO_SE_OrderMain);
            Item(B1MenuTypes.ado_PELVIVIO_SE_SalesOrder, "销售订单", B1MenuTypes.ado_PELVIVIO_SE_OrderMain);
            Item(B1MenuTypes.ado_PELVIVIO_SE_Delegate, "委办单", B1MenuTypes.ado_PELVIVIO_SE_OrderMain);
            Item(B1MenuTypes.ado_PELVIVIO_SE_BusinessOpera, "业务", B1MenuTypes.ado_PELVIVIO_SE_OrderMain);
            // A form-type uid inside the service-agent group. It opens through the same plain
            // ShowForm path.
            Item(B1FormTypes.ado_PELVIVIO_SE_Container, "集装箱号", B1MenuTypes.ado_PELVIVIO_SE_OrderMain);
            Popup(B1MenuTypes.ado_PELVIVIO_LN_OrderMain, "国际运输贸易订单", Top);
            Item(B1MenuTypes.ado_PELVIVIO_LN_Quote, "报价单", B1MenuTypes.ado_PELVIVIO_LN_OrderMain);
            Item(B1MenuTypes.ado_PELVIVIO_LN_SalesOrder, "销售订单", B1MenuTypes.ado_PELVIVIO_LN_OrderMain);
            Item(B1MenuTypes.ado_PELVIVIO_LN_Delegate, "运输单", B1MenuTypes.ado_PELVIVIO_LN_OrderMain);
            Item(B1MenuTypes.ado_PELVIVIO_LN_BusinessOperation, "业务", B1MenuTypes.ado_PELVIVIO_LN_OrderMain);
            Popup(B1MenuTypes.ado_PELVIVIO_OR_OrderMain, "其他订单", Top);
            Item(B1MenuTypes.ado_PELVIVIO_OR_BusinessOperation, "业务", B1MenuTypes.ado_PELVIVIO_OR_OrderMain);
            // Cost group. The A/R and A/P bill entries in it go to the handler's prefix branch
            // only if their uid begins with the bill-draft form type plus "_".
            Popup(B1MenuTypes.ado_PELVIVIO_FF_Cost, "费用结算", Top);
            Item(B1MenuTypes.ado_PELVIVIO_FF_CreateCost, "生成费用", B1MenuTypes.ado_PELVIVIO_FF_Cost);
            Item(B1MenuTypes.ado_PELVIVIO_FF_CreateVoucher, "生成凭证", B1MenuTypes.ado_PELVIVIO_FF_Cost);
            // For a uid with that prefix, the bill-draft form gets the whole uid as KeyValue. One
            // form can then tell which side was clicked.
            Item(B1MenuTypes.ado_PELVIVIO_BillDraft_AR, "应收账单确认", B1MenuTypes.ado_PELVIVIO_FF_Cost);
            Item(B1MenuTypes.ado_PELVIVIO_BillDraft_AP, "应付账单确认", B1MenuTypes.ado_PELVIVIO_FF_Cost);
            Item(B1MenuTypes.ado_PELVIVIO_OpenInvoiceAR, "应收未开票", B1MenuTypes.ado_PELVIVIO_FF_Cost);
            Item(B1MenuTypes.ado_PELVIVIO_OpenInvoiceAP, "应付未收票", B1MenuTypes.ado_PELVIVIO_FF_Cost);
            Item(B1MenuTypes.ado_PELVIVIO_Invoice, "发票", B1MenuTypes.ado_PELVIVIO_FF_Cost);
            // Search group. The handler routes any uid ending in "Find" to B1Form_Find, which gets
            // that uid.
            Popup(B1MenuTypes.ado_PELVIVIO_Find, "查找", Top);
            Item(B1MenuTypes.ado_PELVIVIO_FF_QuoteFind, "货代报价单查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_SE_QuoteFind, "服务代理报价单查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_LN_QuoteFind, "国际运输报价单查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_FF_SalesOrderFind, "货代销售订单查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_SE_SalesOrderFind, "服务代理销售订单查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_LN_SalesOrderFind, "国际运输销售订单查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_FF_DelegateFind, "货代托运单查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_SE_DelegateFind, "服务代理委办单查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_LN_DelegateFind, "国际运输运输单查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_FF_BusinessOperationFind, "货代业务查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_SE_BusinessOperationFind, "服务代理业务查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_LN_BusinessOperationFind, "国际运输业务查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_OR_BusinessOperationFind, "其他业务查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_OpenInvoiceARFind, "应收未开票查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_OpenInvoiceAPFind, "应付未收票查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_FF_BJSClearCustomsFind, "报关查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_FF_BJSApplyCustomsFind, "报检申请查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_FF_BJSWarehouse_INFind, "进仓单查找", B1MenuTypes.ado_PELVIVIO_Find);
            Item(B1MenuTypes.ado_PELVIVIO_InvoiceFind, "发票查找", B1MenuTypes.ado_PELVIVIO_Find);
        }

        /// <summary>
        /// Adds a popup (mt_POPUP) that other entries can name as father. Position -1 and an empty
        /// image path are passed.
        /// </summary>
        private void Popup(string uid, string caption, string father)
        {
            Menus.AddMenu(uid, caption, BoMenuType.mt_POPUP, father, -1, "");
        }

        /// <summary>
        /// Adds a clickable string entry (mt_STRING). The same position and image values are passed
        /// as for popups.
        /// </summary>
        private void Item(string uid, string caption, string father)
        {
            Menus.AddMenu(uid, caption, BoMenuType.mt_STRING, father, -1, "");
        }

        private void B1Menus_FreightForwarder_myMenuEvent(B1AddonBase.B1MenuEvent pVal, ref bool BubbleEvent)
        {
            // Only the after-action event is handled, so BubbleEvent is never changed here.
            if (pVal.BeforeAction) return;
            // The "Find" suffix is tested first, so a uid matching both tests opens the search
            // form. The bill-draft prefix comes next, and everything else falls through to
            // ShowForm(uid).
            if (pVal.MenuUID.EndsWith("Find"))
                ShowForm(B1MenuTypes.ado_PELVIVIO_Find, B1Form_Find.ShowForm(null, pVal.MenuUID));
            else if (pVal.MenuUID.StartsWith(B1FormTypes.ado_PELVIVIO_BillDraft + "_"))   // A/R or A/P side of the bill screen
                ShowForm(B1FormTypes.ado_PELVIVIO_BillDraft, new B1FormInitializePar { KeyValue = pVal.MenuUID });
            else
                ShowForm(pVal.MenuUID);
        }
    }
}
