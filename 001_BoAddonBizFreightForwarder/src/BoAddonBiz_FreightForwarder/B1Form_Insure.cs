/*
 * Serves as the shipping-insurance form opened from a row form that leads back to a parent
 * bill-of-lading form. On initialization it follows the row form's "ParentUID" user data source to
 * that parent, fills currency combo 54, and copies the bill header's cargo value and currency into
 * this form's record only where those fields are still blank. After item 52 or 49 changes, it
 * recomputes item 53 from both values. The table, object code and parent-field names the base
 * class works with are supplied through the overridden properties.
 */
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;
using B1Assistant = SAPBoAddon.B1Assistant;
using B1AddonBase = SAPBoAddon.B1AddonBase;
using SAPbobsCOM;
using SAPbouiCOM;
using System;
using System.Linq;
using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 运送保险
    /// </summary>
    [BusinessBase.ControlB1Form(IsNew = true, FormType = "PELVIVIO_FF_Insure")]
    public partial class B1Form_Insure : B1Form_BaseOperationSon
    {
        /// <summary>
        /// 子表名称
        /// </summary>
        public override string ThisSubTableName
        {
            get { return null; }
        }
        /// <summary>
        /// 子表名称
        /// </summary>
        public override string ThisSubTableName2
        {
            get { return null; }
        }
        /// <summary>
        /// 引用父表字段
        /// </summary>
        public override string FatherField
        {
            get { return "U_IsInsure"; }
        }


        /// <summary>
        /// 父表引用
        /// </summary>
        public override string FatherUDS
        {
            get
            {
                return "OISU_UID";
            }
        }

        public override string ThisTableName
        {
            get
            {
                return "@PELVIVIO_FF_OISU";
            }
        }

        /// <summary>
        /// 此窗口的 CODE.
        /// </summary>
        public override string ThisObjectCode
        {
            get
            {
                return "PELVIVIO_FF_Insure";
            }
        }

        public B1Form_Insure()
        {
            // Both handlers are attached in the constructor, so they are registered before the
            // form raises any choose-list or item event.
            base.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Insure_frm_ChooseFormListEvent);
            base.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Insure_frm_ItemEvent);
        }
        void B1Form_Insure_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Only after-action events are handled, so the calculation reads the value the user
            // has just committed rather than the one before the change.
            if (pVal.BeforeAction)
            {
                return;
            }

            // Items 52 (rate) and 49 (insured amount) are the two inputs, so a change to either
            // one recalculates item 53.
            if ((pVal.ItemUID == "52" && pVal.ItemChanged) || (pVal.ItemUID == "49" && pVal.ItemChanged))//保险费率
            {
                //计算保额
                CalculationAmountInsured();
            }
        }


      
        /// <summary>
        /// 设置此窗口基础信息
        /// </summary>
        /// <param name="FormSetting">传入的基础信息</param>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            // These are assigned before the base call, which receives this same setting object
            // carrying the form type and .srf layout file.
            FormSetting.FormType = ThisObjectCode;
            FormSetting.FormFileName = "PELVIVIO_FF_InsureForm.srf";

            base.FormInfoSetting(FormSetting);
        }
        /// <summary>
        /// 初始化窗口.
        /// </summary>
        /// <param name="InitPar"></param>
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // Base initialization runs first, and everything below reads or writes CurrentForm.
            base.InitializeForm(InitPar);

            //引用父表的数据
            SAPbouiCOM.Form ParentRowForm = SBOApp.Forms.Item(InitPar.FatherFormUID.Split(';')[0]);
            // Only the first ';'-separated id in FatherFormUID is used; that form's "ParentUID"
            // value names the form holding the bill header.
            SAPbouiCOM.Form ParentForm = SBOApp.Forms.Item((ParentRowForm.DataSources.UserDataSources.Item("ParentUID").Value));

            //初始化币种默认公司本位币
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("54"), "DocCurrCod", "CurrName", "OCRN", null, null,
                                              null, true, true, true);
            //保额
            SAPbouiCOM.DBDataSource SData = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);
            //提单表的头部
            SAPbouiCOM.DBDataSource PData = ParentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OBNO");
            //提单头部的货值
            decimal docPriceValue = Convert.ToDecimal(PData.GetValue("U_CargoValue", PData.Offset));
            //提单头部的货值币种
            string docCurrencyValue = ParentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OBNO").GetValue("U_CargoValueUnit", 0).ToString().Trim();

            // An existing value is kept. For a blank field, a header value of 5000 is copied,
            // while a header value of 0 leaves it blank. The header value is read at PData.Offset.
            if (string.IsNullOrEmpty((SData.GetValue("U_CargoValue", SData.Offset)).ToString().Trim()))
            {
                if (docPriceValue > 0)
                {
                    //赋值:保额
                    SData.SetValue("U_CargoValue", SData.Offset, docPriceValue.ToString());
                }
            }

            // The currency is copied only into a blank field and only from a non-empty header
            // currency, which was read from row 0 of the header source.
            if (string.IsNullOrEmpty((SData.GetValue("U_Currency", SData.Offset)).ToString().Trim()))
            {
                if (!string.IsNullOrEmpty(docCurrencyValue))
                {
                    //赋值:保额币种
                    SData.SetValue("U_Currency", SData.Offset, docCurrencyValue);
                }


            }
        }
        /// <summary>
        /// Sums U_CargoValue across every row of the parent's detail source and writes the total to
        /// row 0 of this form's table. It then selects the currency in combo 54 from the first row
        /// of the parent matrix.
        /// </summary>
        private void TotalCargoValue(B1FormInitializePar InitPar)
        {
            string ParentFormKId = SBOAddonBase.Forms.Item(InitPar.FatherFormUID.Split(';')[0]).DataSources.UserDataSources.Item("ParentUID").Value.ToString().Trim();
            SAPbouiCOM.DBDataSource ChildData = SBOAddonBase.Forms.Item(ParentFormKId).DataSources.DBDataSources.Item("@PELVIVIO_FF_BNO1");//提单明细
            SAPbouiCOM.ComboBox combox = CurrentForm.Items.Item("54").Specific;
            decimal cargoValue = 0; //总金额
            // Blank rows are skipped. For example, detail values 100, blank and 250 give 350.
            for (int i = 0; i < ChildData.Size; i++)
            {
                if (!string.IsNullOrEmpty(ChildData.GetValue("U_CargoValue", i).ToString().Trim()))
                {
                    cargoValue = cargoValue + Convert.ToDecimal(ChildData.GetValue("U_CargoValue", i).ToString().Trim());
                }
            }
            //保额
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoValue", 0, cargoValue.ToString());

            //货币同订单一致
            SAPbouiCOM.Matrix mtx1 = SBOAddonBase.Forms.Item(ParentFormKId).Items.Item("mtx_0").Specific;
            // Matrix cells are 1-based, so Item(1) is the first row, and the RowCount check keeps
            // an empty matrix from being read.
            if (mtx1.RowCount > 0)
            {
                if (!string.IsNullOrEmpty(mtx1.Columns.Item("col_19").Cells.Item(1).Specific.Value.ToString().Trim()))
                {
                    // The currency is selected by value, so the cell text must match a value
                    // already loaded into combo 54.
                    combox.Select(mtx1.Columns.Item("col_19").Cells.Item(1).Specific.Value.ToString(), BoSearchKey.psk_ByValue);
                }
            }
        }
        /// <summary>
        /// 计算保额
        /// </summary>
        private void CalculationAmountInsured()
        {
            //保险费率
            string InsuranceRate = B1Assistant.Item.GetValue(CurrentForm, "52").ToString().Trim();
            //保额
            string AmountInsured = B1Assistant.Item.GetValue(CurrentForm, "49").ToString().Trim();
            //保险金额
            if (!string.IsNullOrEmpty(InsuranceRate) && !string.IsNullOrEmpty(AmountInsured))
            {
                // Both fields must be non-empty, otherwise item 53 keeps its previous value.
                decimal InsuranceRateValue = Convert.ToDecimal(InsuranceRate);
                decimal AmountInsuredValue = Convert.ToDecimal(AmountInsured);
                // The rate is a percentage added on top of the amount. Rate 10 and amount 1000
                // give a factor of 1.1 and a total of 1100, which is written to item 53.
                InsuranceRateValue = InsuranceRateValue / 100 + 1;
                decimal TotalValue = AmountInsuredValue * InsuranceRateValue;
                //保险金额
                SAPbouiCOM.EditText EText = CurrentForm.Items.Item("53").Specific;

                EText.Value = TotalValue.ToString().Trim();
            }
        }

    }
}
