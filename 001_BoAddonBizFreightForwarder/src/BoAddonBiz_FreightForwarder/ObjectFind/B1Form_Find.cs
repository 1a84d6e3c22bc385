/*
 * Turns a find-menu ID into the start-up parameters for a lookup form. ShowForm builds one
 * B1FormInitializePar with the fixed call type, the caller's form UID as father and parObject set
 * to false. It then sets KeyValue to the object code that the menu ID maps to. A menu ID that
 * matches no case leaves KeyValue unassigned, and the parameters are still returned.
 */
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPBoAddon;

namespace BoAddonBiz_FreightForwarder.ObjectFind
{
    /// <summary>
    /// 查询窗口显示类
    /// </summary>
    class B1Form_Find
    {
        /// <summary>
        /// The constructor is private, so the class is never instantiated and is used only through
        /// the static ShowForm.
        /// </summary>
        private B1Form_Find()
        {
        }
        /// <summary>
        /// FatherUID is the UID of the form that asks for the lookup, and MenuUID is the clicked
        /// find menu; the caller opens the form from the returned parameters.
        /// </summary>
        public static B1FormInitializePar ShowForm(string FatherUID, string MenuUID)
        {
            B1FormInitializePar InitPar = new B1FormInitializePar();
            InitPar.CallType = B1FormCallType.ct_Fix;
            // The caller's UID is stored unchanged, so any ';'-separated parts it carries reach
            // the opened form as they are.
            InitPar.FatherFormUID = FatherUID;
            InitPar.parObject = false;
            // Each "…Find" menu maps to the object code its form opens; the BO menus map to
            // "BusinessOpera" and the three BJS menus drop the "_BJS" suffix, e.g.
            // Storage_In_BJSFind gives PELVIVIO_FF_Storage.
            switch (MenuUID)
            {
                // The quote, sales order and delegate groups each map the FF, SE and LN prefixes
                // to matching codes, so each prefix gets its own object code.
                case "PELVIVIO_FF_QuoteFind":
                    InitPar.KeyValue = "PELVIVIO_FF_Quote";
                    break;
                case "PELVIVIO_SE_QuoteFind":
                    InitPar.KeyValue = "PELVIVIO_SE_Quote";
                    break;
                case "PELVIVIO_LN_QuoteFind":
                    InitPar.KeyValue = "PELVIVIO_LN_Quote";
                    break;

                case "PELVIVIO_FF_SalesOrderFind":
                    InitPar.KeyValue = "PELVIVIO_FF_SalesOrder";
                    break;
                case "PELVIVIO_SE_SalesOrderFind":
                    InitPar.KeyValue = "PELVIVIO_SE_SalesOrder";
                    break;
                case "PELVIVIO_LN_SalesOrderFind":
                    InitPar.KeyValue = "PELVIVIO_LN_SalesOrder";
                    break;

                case "PELVIVIO_FF_DelegateFind":
                    InitPar.KeyValue = "PELVIVIO_FF_Delegate";
                    break;
                case "PELVIVIO_SE_DelegateFind":
                    InitPar.KeyValue = "PELVIVIO_SE_Delegate";
                    break;
                case "PELVIVIO_LN_DelegateFind":
                    InitPar.KeyValue = "PELVIVIO_LN_Delegate";
                    break;

                case "PELVIVIO_FF_BOFind":
                    InitPar.KeyValue = "PELVIVIO_FF_BusinessOpera";
                    break;
                case "PELVIVIO_SE_BOFind":
                    InitPar.KeyValue = "PELVIVIO_SE_BusinessOpera";
                    break;
                case "PELVIVIO_LN_BOFind":
                    InitPar.KeyValue = "PELVIVIO_LN_BusinessOpera";
                    break;
                // OR appears only in the BusinessOpera group, so no other OR find menu resolves to
                // a code.
                case "PELVIVIO_OR_BOFind":
                    InitPar.KeyValue = "PELVIVIO_OR_BusinessOpera";
                    break;

                // These last mappings have no FF/SE/LN variants; each menu has exactly one target.
                case "PELVIVIO_OpenInvoiceARFind":
                    InitPar.KeyValue = "PELVIVIO_OpenInvoiceAR";
                    break;
                case "PELVIVIO_OpenInvoiceAPFind":
                    InitPar.KeyValue = "PELVIVIO_OpenInvoiceAP";
                    break;
                case "PELVIVIO_FF_Clearance_BJSFind":
                    InitPar.KeyValue = "PELVIVIO_FF_Clearance";
                    break;
                case "PELVIVIO_FF_ApplyCustoms_BJSFind":
                    InitPar.KeyValue = "PELVIVIO_FF_ApplyCustoms";
                    break;
                case "PELVIVIO_FF_Storage_In_BJSFind":
                    InitPar.KeyValue = "PELVIVIO_FF_Storage";
                    break;
                case "PELVIVIO_InvoiceFind":
                    InitPar.KeyValue = "PELVIVIO_Invoice";
                    break;
            }
            // The parameters are returned even when the switch matched nothing, so callers must
            // cope with an unset KeyValue.
            return InitPar;
        }
    }
}
