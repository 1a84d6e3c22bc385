/*
 * Fills the arrival-at-port step of a job from the job form it was opened from. Three header
 * combos are loaded from lookup tables. When a parent form is given, the house-bill receiver is
 * always copied and a missing notifier is filled in. A new document also takes the bill numbers,
 * parties, ports, ETA/ATA, quantities, weights and cargo type. The transit items are then shown or
 * hidden by the job's onward-transit flag.
 */
using SAPBoAddon;
using SAPbouiCOM;
using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder.Other
{
    /// <summary>
    /// 其他业务到港
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_OR_ArrivePort")]
    public partial class B1Form_ArrivePort_Other : B1Form_BaseOperationSon
    {
        public override string FatherField { get { return "U_IsArrivePort"; } }

        public override string FatherUDS { get { return "OARP_UID"; } }

        /// <summary>
        /// Header data source that InitializeForm and the event handlers read and write.
        /// </summary>
        public override string ThisTableName { get { return "@PELVIVIO_OR_OARP"; } }

        public override string ThisObjectCode { get { return "PELVIVIO_OR_ArrivePort"; } }

        public override string ThisSubTableName { get { return null; } }

        public override string ThisSubTableName2 { get { return null; } }

        public B1Form_ArrivePort_Other()
        {
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_ArrivePort_frm_ChooseFormListEvent);
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_ArrivePort_frm_ItemEvent);
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_OR_ArrivePort";
            FormSetting.FormFileName = "PELVIVIO_OR_ArrivePortForm.srf";
            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            Utils.InitialItemComboBox(this.SBOCompany, this.CurrentForm.Items.Item("109"), "Code", "Name", "@PELVIVIO_FF_CATY", "Code", null, null, true, true, true);
            Utils.InitialItemComboBox(this.SBOCompany, this.CurrentForm.Items.Item("67"), "Code", "Name", "@PELVIVIO_FF_OPCT", "Code", null, null, true, true, true);
            Utils.InitialItemComboBox(this.SBOCompany, this.CurrentForm.Items.Item("x-57"), "Code", "Name", "@PELVIVIO_FF_OMOT", "Code", null, null, true, true, true);

            base.InitializeForm(InitPar);
            // Without a parent form UID the form stands alone: nothing is taken from a job and the
            // transit items keep their state.
            if (string.IsNullOrEmpty(InitPar.FatherFormUID)) return;

            DBDataSource MBLDS = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_OR_OBNO");
            DBDataSource SBLDS = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_OR_BNO1");
            DBDataSource NotifierDS = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_OR_BNO4");
            DBDataSource ArrPortDS = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);

            // 分单收货人每次打开都取自业务单；其余到港信息只在新单时带出
            ArrPortDS.SetValue("U_SBLReceiverCode", 0, NotifierDS.GetValue("U_ReceiverCode", 0));
            ArrPortDS.SetValue("U_SBLReceiverName", 0, NotifierDS.GetValue("U_Receiver", 0));
            if (this.CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
            {
                foreach (string field in new[] { "U_MBLEntry", "U_MBLNumber", "U_SBLNumber", "U_DelegateCardCode", "U_DelegateCardName", "U_EndDelegateCode",
                    "U_EndDelegateName", "U_EndPortCode", "U_EndPortThCode", "U_EndPort", "U_ETA", "U_ATA" })
                {
                    // Each of these twelve fields has the same name in the job header, so each is
                    // copied from row 0 one to one.
                    ArrPortDS.SetValue(field, 0, MBLDS.GetValue(field, 0));
                }
                // From here the names differ: job U_Quantity becomes the cargo number,
                // U_GrossWeight the rough weight and U_BillingWeight the net weight.
                ArrPortDS.SetValue("U_CargoNumber", 0, MBLDS.GetValue("U_Quantity", 0));
                ArrPortDS.SetValue("U_RoughWeight", 0, MBLDS.GetValue("U_GrossWeight", 0));
                ArrPortDS.SetValue("U_NetWeight", 0, MBLDS.GetValue("U_BillingWeight", 0));
                // Cargo type comes only from the job's first cargo line (row 0), however many
                // lines the job has.
                ArrPortDS.SetValue("U_CargoType", 0, SBLDS.GetValue("U_CargoType", 0));
                // The in-stock date defaults to the ATA the loop just copied, so this line must
                // stay after the loop. A blank job ATA leaves it blank.
                ArrPortDS.SetValue("U_InStockDate", 0, ArrPortDS.GetValue("U_ATA", 0));
            }
            // Runs in every mode once a parent is given, so the transit items follow the job's
            // current flag.
            SetTransit();

            // 未填通知人时取业务单分单的通知人
            string Notifier = NotifierDS.GetValue("U_Notifier", NotifierDS.Offset).Trim();
            // Both sides are read at their Offset rather than row 0. A notifier name already on
            // the arrival is never overwritten, and a blank job notifier changes nothing.
            if (string.IsNullOrEmpty(ArrPortDS.GetValue("U_SBLNotifierName", ArrPortDS.Offset).Trim()) && !string.IsNullOrEmpty(Notifier))
            {
                ArrPortDS.SetValue("U_SBLNotifierCode", ArrPortDS.Offset, NotifierDS.GetValue("U_NotifierCode", NotifierDS.Offset).Trim());
                ArrPortDS.SetValue("U_SBLNotifierName", ArrPortDS.Offset, Notifier);
            }
        }
    }
}
