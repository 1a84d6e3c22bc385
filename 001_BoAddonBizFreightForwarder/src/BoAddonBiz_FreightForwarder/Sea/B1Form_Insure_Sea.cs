/*
 * Drives the sea insurance child form, which is bound to table @PELVIVIO_SE_OISU and object code
 * PELVIVIO_SE_Insure, and has no detail tables. The constructor wires the choose-from-list and
 * item event handlers. InitializeForm climbs two form levels: first to the parent form named in
 * FatherFormUID, then to that form's own parent, whose UID is stored in the user data source
 * "ParentUID". From that top form it copies the cargo value and its currency into the insurance
 * header. CalculationAmountInsured then derives the insured amount from the premium percentage and
 * the cargo value on this form.
 */
using System;
using System.Linq;
using SAPbouiCOM;
using SAPBoAddon;
using B1Assistant = SAPBoAddon.B1Assistant;
using BoAddonBiz_FreightForwarder.BusinessBase;
using MSforms = System.Windows.Forms;
using System.Data;

namespace BoAddonBiz_FreightForwarder.Sea
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_SE_Insure")]
    public partial class B1Form_Insure_Sea : B1Form_BaseOperationSon
    {
        /// <summary>
        /// 业务操作主表(点数行明细)
        /// </summary>
        public override string ThisSubTableName { get { return null; } }
        /// <summary>
        /// 业务操作从表(报关情报行明细)
        /// </summary>
        public override string ThisSubTableName2 { get { return null; } }
        /// <summary>
        /// 是选择购买保险判断字段(整个业务操作表中只要其中一个买启用保险))
        /// </summary>
        public override string FatherField { get { return "U_IsInsure"; } }
        /// <summary>
        /// 父单保险交货单UDS唯一码
        /// </summary>
        public override string FatherUDS { get { return "OISU_UID"; } }
        /// <summary>
        /// 当前表
        /// </summary>
        public override string ThisTableName { get { return "@PELVIVIO_SE_OISU"; } }
        /// <summary>
        /// 当前窗体类型
        /// </summary>
        public override string ThisObjectCode { get { return "PELVIVIO_SE_Insure"; } }
        /// <summary>
        /// The handlers are attached once per instance here, before any form event can fire.
        /// </summary>
        public B1Form_Insure_Sea()
        {
            this.frm_ChooseFormListEvent += new SAPBoAddon.IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Insure_frm_ChooseFormListEvent);
            this.frm_ItemEvent += new SAPBoAddon.IB1FormEvents.B1ItemEventEventHandler(B1Form_Insure_frm_ItemEvent);
        }

        /// <summary>
        /// 加载表单参数设置
        /// </summary>
        /// <param name="FormSetting"></param>
        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            // This value matches the FormType in the ControlB1Form attribute. It is set before the
            // base call so that the base setup reads it together with the .srf file name.
            FormSetting.FormType = "PELVIVIO_SE_Insure";
            FormSetting.FormFileName = "PELVIVIO_SE_InsureForm.srf";
            base.FormInfoSetting(FormSetting);
        }
        /// <summary>
        /// 窗体初始化后加载数据
        /// </summary>
        /// <param name="InitPar"></param>
        protected override void InitializeForm(SAPBoAddon.B1FormInitializePar InitPar)
        {
            // The base call runs first so that CurrentForm and its data sources exist before the
            // items below are touched.
            base.InitializeForm(InitPar);
            // FatherFormUID can hold several ';'-separated parts; only the first is a form UID.
            // For example, "F_7;abc" resolves to form "F_7".
            SAPbouiCOM.Form parentForm = SBOApp.Forms.Item(InitPar.FatherFormUID.Split(';')[0]);
            SAPbouiCOM.Form parenParentForm = SBOApp.Forms.Item(parentForm.DataSources.UserDataSources.Item("ParentUID").Value);
            // This fills combo "54" with currencies from OCRN, so the currency copied below can be
            // shown against a loaded list.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("54"), "DocCurrCod", "CurrName", "OCRN");
            // The header is single-row, so row 0 receives the cargo value and currency read from
            // row 0 of the top form's @PELVIVIO_SE_OBNO.
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoValue", 0, parenParentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OBNO").GetValue("U_CargoValue", 0));
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_Currency", 0, parenParentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OBNO").GetValue("U_CargoValueUnit", 0));
        }
        /// <summary>
        /// 统计所有点数行明细的货物总额(彻底取消点数行货物总额)
        /// </summary>
        /// <param name="InitPar"></param>
        private void TotalCargoValue(SAPBoAddon.B1FormInitializePar InitPar)
        {
            // This follows the same parent and grandparent chain as InitializeForm, but reads the
            // top form through SBOAddonBase.Forms.
            string UuidFather = SBOAddonBase.Forms.Item(InitPar.FatherFormUID.Split(';')[0]).DataSources.UserDataSources.Item("ParentUID").Value.ToString().Trim();
            SAPbouiCOM.DBDataSource oDBData2 = SBOAddonBase.Forms.Item(UuidFather).DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO1");
            SAPbouiCOM.ComboBox combo_currency = CurrentForm.Items.Item("54").Specific;
            decimal currencyTotalCargoValue = new decimal(0);
            // This sums U_CargoValue over every row of @PELVIVIO_SE_BNO1 and skips blank cells.
            // For example, "100", "" and "250.5" give 350.5. Non-blank text is parsed with the
            // current culture.
            for (int i = 0; i < oDBData2.Size; i++)
            {
                if (!string.IsNullOrEmpty(oDBData2.GetValue("U_CargoValue", i).ToString().Trim()))
                {
                    currencyTotalCargoValue = currencyTotalCargoValue + Convert.ToDecimal(oDBData2.GetValue("U_CargoValue", i).ToString().Trim());
                }
            }
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoValue", 0, currencyTotalCargoValue.ToString());
            SAPbouiCOM.Matrix mtx_header = SBOAddonBase.Forms.Item(UuidFather).Items.Item("mtx_0").Specific;
            if (mtx_header.RowCount > 0)
            {
                // Matrix cells are 1-based, so the currency comes from the first row of col_19,
                // and only when that cell is non-empty.
                if (mtx_header.Columns.Item("col_19").Cells.Item(1).Specific.Value.ToString().Trim() != "")
                {
                    // psk_ByValue selects the combo entry whose value, not whose description,
                    // equals the cell text.
                    combo_currency.Select(mtx_header.Columns.Item("col_19").Cells.Item(1).Specific.Value.ToString(), BoSearchKey.psk_ByValue);
                }
            }
        }

        /// <summary>
        /// 计算投保金额
        /// </summary>
        private void CalculationAmountInsured()
        {
            //保险费%
            string InsurancePremiumParentForm = B1Assistant.Item.GetValue(CurrentForm, "52").ToString().Trim();
            //货物总金额
            string TotalCargoValueParentForm = B1Assistant.Item.GetValue(CurrentForm, "49").ToString().Trim();
            // Both fields must be filled. If either is blank, field "53" keeps its previous value.
            if (!string.IsNullOrEmpty(InsurancePremiumParentForm) && !string.IsNullOrEmpty(TotalCargoValueParentForm))
            {
                decimal decimalInsurancePremiumParentForm = Convert.ToDecimal(InsurancePremiumParentForm);
                decimal decimalTotalCargoValueParentForm = Convert.ToDecimal(TotalCargoValueParentForm);
                //投保金额=（保险费%+100）*货物总金额
                decimalInsurancePremiumParentForm = (decimalInsurancePremiumParentForm / 100) + 1;
                decimal calculation = decimalTotalCargoValueParentForm * decimalInsurancePremiumParentForm;
                SAPbouiCOM.EditText edt_InsuredAmount = CurrentForm.Items.Item("53").Specific;
                // decimal.ToString uses the current culture, so the decimal separator written to
                // "53" follows the machine's regional settings.
                edt_InsuredAmount.Value = calculation.ToString().Trim();
            }
        }

    }
}
