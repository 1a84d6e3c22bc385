/*
 * Adapts the shared quote form to freight forwarding by naming the FF quote tables and the
 * delegate and sales-order object codes the base class targets. It also routes chooser events
 * through a partner-type filter.
 */
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPbouiCOM;
using SAPbobsCOM;
namespace BoAddonBiz_FreightForwarder.Air
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_FF_Quote")]
    public partial class B1Form_Quote_Air: B1Form_Quote_Base
    {
        public B1Form_Quote_Air()
            : base()
        {
            this.frm_ItemEvent += new SAPBoAddon.IB1FormEvents.B1ItemEventEventHandler(B1Form_Quote_Air_frm_ItemEvent);
            this.frm_ChooseFormListEvent += new SAPBoAddon.IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Quote_Air_frm_ChooseFormListEvent);
        }

        void B1Form_Quote_Air_frm_ItemEvent(SAPBoAddon.B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if ( pVal.Before_Action == false )
            {
                return;
            }
        }

        /// <summary>
        /// Nothing here checks the chooser UID or the event phase. Every chooser event on this
        /// form, before and after, goes to Utils.PartnerTypeOnly with type "C", which leaves that
        /// filtering to the helper.
        /// </summary>
        void B1Form_Quote_Air_frm_ChooseFormListEvent(SAPBoAddon.B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // 选择客户之前：报价单只列出客户
            Utils.PartnerTypeOnly(CurrentForm, pVal, "C");
        }

        #region Variables

        /// <summary>
        /// Quote header and line tables; the '@' prefix marks them as user-defined tables.
        /// </summary>
        protected override string PELVIVIO_OQOT { get { return "@PELVIVIO_FF_OQOT"; } }

        protected override string PELVIVIO_QOT1 { get { return "@PELVIVIO_FF_QOT1"; } }

        protected override string PELVIVIO_QOT2 { get { return "@PELVIVIO_FF_QOT2"; } }

        protected override string PELVIVIO_QOT3 { get { return "@PELVIVIO_FF_QOT3"; } }

        protected override string PELVIVIO_QOT4 { get { return "@PELVIVIO_FF_QOT4"; } }

        protected override string PELVIVIO_QOT5 { get { return "@PELVIVIO_FF_QOT5"; } }

        protected override string PELVIVIO_QOT6 { get { return "@PELVIVIO_FF_QOT6"; } }

        protected override string PELVIVIO_QOT7 { get { return "@PELVIVIO_FF_QOT7"; } }

        /// <summary>
        /// Object codes, without '@', that the base receives as the delegate and sales-order
        /// targets.
        /// </summary>
        protected override string Target_Delegate_Object { get { return "PELVIVIO_FF_Delegate"; } }

        protected override string Target_SalesOrder_Object { get { return "PELVIVIO_FF_SalesOrder"; } }

        #endregion

        #region override
        /// <summary>
        /// Fills in the type and file name before the base call, so the base works with both
        /// already set.
        /// </summary>
        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_Quote";
            // This evaluates to "PELVIVIO_FF_QuoteForm.srf", and that file must sit next to the
            // form type.
            FormSetting.FormFileName = "PELVIVIO_FF_Quote".ToString() + "Form.srf";

            base.FormInfoSetting(FormSetting);
        }
       
        #endregion
    }
}
