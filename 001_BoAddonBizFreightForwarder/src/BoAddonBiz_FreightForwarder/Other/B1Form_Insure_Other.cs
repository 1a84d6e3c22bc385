/*
 * Sets up the insurance step of a job. Item 54 lists currencies, and a new document takes the
 * job's cargo value and its currency. CalculationAmountInsured runs from the validate event of
 * items 52 and 49 and writes the insured amount into item 53.
 */
using System;

using SAPbouiCOM;

using SAPBoAddon;

using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder.Other
{
    /// <summary>
    /// 其他业务投保
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_OR_Insure")]
    public partial class B1Form_Insure_Other : B1Form_BaseOperationSon
    {
        public override string ThisSubTableName { get { return null; } }

        public override string ThisSubTableName2 { get { return null; } }

        public override string FatherField { get { return "U_IsInsure"; } }

        public override string FatherUDS { get { return "OISU_UID"; } }

        public override string ThisTableName { get { return "@PELVIVIO_OR_OISU"; } }

        public override string ThisObjectCode { get { return "PELVIVIO_OR_Insure"; } }

        public B1Form_Insure_Other()
        {
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Insure_frm_ChooseFormListEvent);
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Insure_frm_ItemEvent);
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_OR_Insure";
            FormSetting.FormFileName = "PELVIVIO_OR_InsureForm.srf";
            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            base.InitializeForm(InitPar);
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("54"), "DocCurrCod", "CurrName", "OCRN", null, null, null, true, true, true);

            // 新单的货值及币种取自业务单
            if (CurrentForm.Mode != BoFormMode.fm_ADD_MODE) return;
            // Cargo value and currency come from row 0 of the job header.
            DBDataSource job = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_OR_OBNO");
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoValue", 0, job.GetValue("U_CargoValue", 0));
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_Currency", 0, job.GetValue("U_CargoValueUnit", 0));
        }

        #region 计算保险费和投保金额
        private void CalculationAmountInsured()
        {
            string Insured_Ratio = SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "52").ToString().Trim();
            string AmountInsured = SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "49").ToString().Trim();
            // Both texts must be non-blank, otherwise item 53 keeps its value.
            if (!string.IsNullOrEmpty(Insured_Ratio) && !string.IsNullOrEmpty(AmountInsured))
            {
                // 保费比例为加成百分比：货值 × (1 + 比例/100)
                decimal premiums = Convert.ToDecimal(AmountInsured) * (Convert.ToDecimal(Insured_Ratio) / 100 + 1);
                // Example: a value of 1000 with a ratio of 10 gives 1000 × (10/100 + 1) = 1100.0,
                // written as decimal text. Convert.ToDecimal follows the current culture and
                // throws on non-numeric text.
                EditText _Premiums = CurrentForm.Items.Item("53").Specific;
                _Premiums.Value = premiums.ToString().Trim();
            }
        }
        #endregion
    }
}
