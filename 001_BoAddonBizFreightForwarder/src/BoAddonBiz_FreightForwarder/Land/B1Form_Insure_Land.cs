/*
 * Insurance child form of a land booking, bound to the header table @PELVIVIO_LN_OISU and linked
 * to its parent through U_IsInsure and the user data source OISU_UID. InitializeForm runs the base
 * setup and finds the parent form from FatherFormUID. It then reaches the booking form through the
 * parent's ParentUID, fills the currency combo, and copies the booking's cargo value and its unit
 * into row 0. TotalCargoValue sums cargo values over the booking's cargo lines instead.
 * CalculationAmountInsured derives the value in item 53 from items 49 and 52.
 */
using System;
using System.Linq;

using SAPbobsCOM;
using SAPbouiCOM;

using SAPBoAddon;

using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder.Land
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_LN_Insure")]
    public partial class B1Form_Insure_Land : B1Form_BaseOperationSon
    {
        /// <summary>
        /// Both sub-table names are null, so only ThisTableName holds this form's data.
        /// </summary>
        public override string ThisSubTableName { get { return null; } }

        public override string ThisSubTableName2 { get { return null; } }

        public override string FatherField { get { return "U_IsInsure"; } }

        public override string FatherUDS { get { return "OISU_UID"; } }

        public override string ThisTableName { get { return "@PELVIVIO_LN_OISU"; } }

        public override string ThisObjectCode { get { return "PELVIVIO_LN_Insure"; } }

        /// <summary>
        /// B1Form
        /// </summary>
        public B1Form_Insure_Land()
        {
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Insure_frm_ChooseFormListEvent);
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Insure_frm_ItemEvent);
         }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_LN_Insure";
            FormSetting.FormFileName = "PELVIVIO_LN_InsureForm.srf";
            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            base.InitializeForm(InitPar);

            // FatherFormUID can hold several UIDs separated by ';' and only the first is used as
            // the parent form. That form's ParentUID user data source names the booking form,
            // which is therefore two levels up.
            Form _thisForm = SBOApp.Forms.Item(InitPar.FatherFormUID.Split(';')[0]);
            Form _bookingForm = SBOApp.Forms.Item(_thisForm.DataSources.UserDataSources.Item("ParentUID").Value);

            // Item "54" gets currency codes (DocCurrCod) as values and currency names (CurrName)
            // as descriptions, taken from OCRN.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("54"), "DocCurrCod", "CurrName", "OCRN", null, null, null, true, true, true);

            // Cargo value and currency default to the booking header's row 0 values U_CargoValue
            // and U_CargoValueUnit, written into row 0 of this form's table.
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoValue", 0, _bookingForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_OBNO").GetValue("U_CargoValue", 0));
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_Currency", 0, _bookingForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_OBNO").GetValue("U_CargoValueUnit", 0));
        }

        /// <summary>
        /// 汇总货值金额
        /// </summary>
        /// <param name="InitPar"></param>
        private void TotalCargoValue(B1FormInitializePar InitPar)
        {
            // Uses the same two-level parent chain as InitializeForm, trimming the booking UID
            // before lookup.
            string _bookingFormUID = SBOAddonBase.Forms.Item(InitPar.FatherFormUID.Split(';')[0]).DataSources.UserDataSources.Item("ParentUID").Value.Trim();
            DBDataSource _bookingCargr = SBOAddonBase.Forms.Item(_bookingFormUID).DataSources.DBDataSources.Item("@PELVIVIO_LN_BNO1");
            ComboBox _cargoValueCurrency = CurrentForm.Items.Item("54").Specific;
            decimal total_AmountInsured = 0;
            // Blank U_CargoValue entries are skipped. For example, lines "100", "" and "250.5" sum
            // to 350.5, and a non-blank value that is not a number makes Convert.ToDecimal throw.
            for (int n = 0; n < _bookingCargr.Size; n++)
            {
                if (!string.IsNullOrEmpty(_bookingCargr.GetValue("U_CargoValue", n).ToString().Trim()))
                {
                    total_AmountInsured += Convert.ToDecimal(_bookingCargr.GetValue("U_CargoValue", n).ToString().Trim());
                }
            }
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoValue", 0, total_AmountInsured.ToString());
            //货币


            Matrix _cargoMt = (Matrix)SBOAddonBase.Forms.Item(_bookingFormUID).Items.Item("mtx_0").Specific;
            // The currency comes from col_19 of the first row of the booking matrix (cells are
            // 1-based) and is selected by value. With no rows, or a blank cell, the combo keeps
            // its current value.
            if (_cargoMt.RowCount > 0)
            {
                if (!string.IsNullOrEmpty(_cargoMt.Columns.Item("col_19").Cells.Item(1).Specific.Value.ToString().Trim()))
                {
                    _cargoValueCurrency.Select(_cargoMt.Columns.Item("col_19").Cells.Item(1).Specific.Value.ToString(), BoSearchKey.psk_ByValue);
                }
            }
        }

        #region 计算保险费和投保金额
        private void CalculationAmountInsured()
        {
            string Insured_Ratio = SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "52").ToString().Trim();
            string AmountInsured = SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "49").ToString().Trim();
            // Nothing is written unless both the ratio (item 52) and the amount (item 49) are
            // non-blank.
            if (!string.IsNullOrEmpty(Insured_Ratio) && !string.IsNullOrEmpty(AmountInsured))
            {
                decimal ratio = Convert.ToDecimal(Insured_Ratio);
                decimal Amout = Convert.ToDecimal(AmountInsured);
                // The ratio is a percentage added on top of the amount. For example, ratio 10 and
                // amount 1000 give 1.1 and 1000 × 1.1 = 1100, which is written to item 53.
                ratio = (ratio / 100) + 1;
                decimal premiums = Amout * ratio;
                EditText _Premiums = CurrentForm.Items.Item("53").Specific;
                _Premiums.Value = premiums.ToString().Trim();
            }
        }
        #endregion
    }
}
