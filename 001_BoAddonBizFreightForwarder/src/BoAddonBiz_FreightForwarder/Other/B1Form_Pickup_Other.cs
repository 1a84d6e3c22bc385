/*
 * Runs the pickup step of an other-business job, keeping one pickup record per job in
 * "@PELVIVIO_OR_OPUP", with no line tables. InitializeForm fills the cargo combo from the job
 * form's cargo lines. In add mode it selects the first line and calls SelectCargo to copy that
 * line's figures into the pickup. Afterwards each cargo choice goes through SelectCargo, which
 * keys on the line's LineId.
 */
using System.Text.RegularExpressions;

using SAPbouiCOM;

using SAPBoAddon;

using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder.Other
{
    /// <summary>
    /// 其他业务提货
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_OR_Pickup")]
    public partial class B1Form_Pickup_Other : B1Form_BaseOperationSon
    {
        public override string ThisSubTableName { get { return null; } }

        public override string ThisSubTableName2 { get { return null; } }

        public override string FatherField { get { return "U_IsPickup"; } }

        public override string FatherUDS { get { return "OPUP_UID"; } }

        public override string ThisTableName { get { return "@PELVIVIO_OR_OPUP"; } }

        public override string ThisObjectCode { get { return "PELVIVIO_OR_Pickup"; } }

        public B1Form_Pickup_Other()
        {
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Pickup_frm_ChooseFormListEvent);
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Pickup_frm_ItemEvent);
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_OR_Pickup";
            FormSetting.FormFileName = "PELVIVIO_OR_PickupForm.srf";
            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // Fills combo "95" from "@PELVIVIO_FF_OPCT" before the base initialisation runs.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("95"), "Code", "Name", "@PELVIVIO_FF_OPCT", "Code", null, null, true, true, true);
            base.InitializeForm(InitPar);

            // 业务单的货物明细作为货物下拉选项；新单带出第一行货物
            ComboBox cargo = (ComboBox)CurrentForm.Items.Item("1000007").Specific;
            DBDataSource jobCargo = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_OR_BNO1");
            for (int n = 0; n < jobCargo.Size; n++)
            {
                // The value is the job line's LineId, which SelectCargo later matches. The label
                // is only the text before the first carriage return, so "Steel coils\rGrade A"
                // shows as "Steel coils".
                cargo.ValidValues.Add(jobCargo.GetValue("LineId", n).Trim(), Regex.Split(jobCargo.GetValue("U_CargoName", n).Trim(), "\r")[0]);
            }
            // Existing pickups keep their stored values; only a new one gets defaults.
            if (CurrentForm.Mode != BoFormMode.fm_ADD_MODE) return;
            // Weight starts at "0" so it has a value even when the job has no cargo lines; a
            // matched line later overwrites it with its billing weight.
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_Weight", 0, "0");
            if (cargo.ValidValues.Count > 0)
            {
                cargo.Select(0, BoSearchKey.psk_Index);
                SelectCargo();
            }
        }

        /// <summary>
        /// 选择货物时,带出业务单中对应的信息
        /// </summary>
        private void SelectCargo()
        {
            string lineId = ((ComboBox)CurrentForm.Items.Item("1000007").Specific).Value.Trim();
            DBDataSource pickup = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);
            // U_BaseLine takes the chosen LineId even when no job line matches, and then the other
            // cargo fields keep their previous values.
            pickup.SetValue("U_BaseLine", 0, lineId);
            DBDataSource jobCargo = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_OR_BNO1");
            for (int i = 0; i < jobCargo.Size; i++)
            {
                if (jobCargo.GetValue("LineId", i).Trim() == lineId)
                {
                    pickup.SetValue("U_CargoSize", 0, jobCargo.GetValue("U_CargoSize", i));
                    pickup.SetValue("U_CargoQuantity", 0, jobCargo.GetValue("U_Quantity", i));
                    pickup.SetValue("U_TotalVolumn", 0, jobCargo.GetValue("U_Volume", i));
                    pickup.SetValue("U_EstimateGross", 0, jobCargo.GetValue("U_GrossWeight", i));
                    pickup.SetValue("U_Weight", 0, jobCargo.GetValue("U_BillingWeight", i));
                    pickup.SetValue("U_PackagedForm", 0, jobCargo.GetValue("U_PackForm", i));
                    pickup.SetValue("U_CargoType", 0, jobCargo.GetValue("U_CargoType", i));
                    // LineIds are unique within the job, so the first match ends the copy.
                    return;
                }
            }
        }
    }
}
