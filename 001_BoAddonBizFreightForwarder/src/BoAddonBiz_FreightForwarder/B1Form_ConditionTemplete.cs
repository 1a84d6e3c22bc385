/*
 * Runs the condition-template form, whose header lives in @PELVIVIO_FF_OFCT and whose lines live
 * in @PELVIVIO_FF_FCT1, shown in matrix mtx_0. The B1Form base reads FormInfoSetting to bind the
 * form file and the matrix. It then uses InitializeForm to fill the currency combo, and
 * FormEditModeChange when the form mode switches. A choose-from-list on CFL_0 copies the picked
 * item's code and name into the header. Before saving, the fee code must be filled in and must not
 * already appear in any stored header row.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using SAPbobsCOM;
using SAPbouiCOM;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;

using BoAddonBiz_FreightForwarder.BusinessBase;


namespace BoAddonBiz_FreightForwarder
{
	[ControlB1Form(IsNew = true, FormType = "PELVIVIO_FF_ConditionTemp")]
	partial class B1Form_ConditionTemplete : B1Form
	{
		/// <summary>
		/// Each handler is attached once, when the form object is built.
		/// </summary>
		public B1Form_ConditionTemplete()
        {            
            this.frm_ItemEvent += B1Form_ConditionTemplete_frm_ItemEvent;
            this.frm_ChooseFormListEvent += B1Form_ConditionTemplete_frm_ChooseFormListEvent;
            this.frm_MenuEvent += B1Form_ConditionTemplete_frm_MenuEvent;
        }

        private void B1Form_ConditionTemplete_frm_MenuEvent(B1MenuEvent pVal, ref bool BubbleEvent)
        {
        }

        private void B1Form_ConditionTemplete_frm_ChooseFormListEvent(B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // Values are written only in the after-action pass, once the user has confirmed a
            // choice.
            if (pVal.BeforeAction)
            {
                return;
            }

            switch (pVal.ChooseFromListUID)
            {
                case "CFL_0":
                    var dbds = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OFCT");
                    // Only the first selected row (index 0) is used, and both fields are written
                    // at the header source's current Offset.
                    dbds.SetValue("U_FeeCode", dbds.Offset, pVal.SelectedObjects.GetValue("ItemCode", 0).ToString());
                    dbds.SetValue("U_FeeName", dbds.Offset, pVal.SelectedObjects.GetValue("ItemName", 0).ToString());
                    break;
            }
        }

        private bool CheckItemCode()
        {
            var dbds = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OFCT");
            // The fee code is read from row 0 of the header source and trimmed, so a code made
            // only of spaces counts as empty and stops the save.
            string FeeCode = dbds.GetValue("U_FeeCode", 0).Trim();
            if (string.IsNullOrEmpty(FeeCode))
            {
                SBOApp.MessageBox("请选择费用项");
                return false;
            }

            Recordset rsChe = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Single quotes are doubled before the code goes into the SQL literal, so A'1 becomes
            // A''1 and the string stays closed.
            string strChe = string.Format("select COUNT(*) as C from [@PELVIVIO_FF_OFCT] where U_FeeCode= '{0}'", FeeCode.Replace("'", "''"));
            rsChe.DoQuery(strChe);
            // COUNT(*) is compared as trimmed text, and any count other than 0 blocks the save
            // because the fee code is already in a stored header.
            if (rsChe.Fields.Item("C").Value.ToString().Trim() == "0")
            {
                return true;
            }
            else
            {
                SBOApp.MessageBox("此费用项已在系统中创建了条件模板，请使用查找进行查看。");
                return false;
            }
        }

        protected override bool BeforeSaveCheckFormData()
        {
           // The save goes ahead only when CheckItemCode returns true.
           return CheckItemCode();
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            switch (frmEditMode)
            {
                case SAPBoAddon.frmItemEditMode.fe_AddMode:

                    var dbds = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OFCT");
                    // In add mode the document date defaults to today, written as an eight-digit
                    // yyyyMMdd string.
                    dbds.SetValue("U_DocDate", dbds.Offset, DateTime.Now.ToString("yyyyMMdd"));

                    this.Matrix_AutoAddLine();
                    break;
                default:
                    break;
            }
        }


        /// <summary>
        /// 窗体信息设置
        /// </summary>
        /// <param name="FormSetting"></param>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_ConditionTemp";
            // Resolves to PELVIVIO_FF_ConditionTempForm.srf.
            FormSetting.FormFileName = "PELVIVIO_FF_ConditionTemp" + "Form.srf";////必須 與 窗體的srf檔名稱相同.
            FormSetting.AutoGetObjectNextNumber = true;//開啟自動編號

            #region Matrix Settings
          
            FormSetting.MatrixSetting.MtxUID = "mtx_0";
            FormSetting.MatrixSetting.AutoAddNewLine = true;//自動增加空白行

            FormSetting.MatrixSetting.NotAllowNoLineSave = false; //是否不允许没有行数据的存在
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_1"; //行Key 與MatrixSetting.TableKeyField對應
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;//自動修正DBDataSource(Object Key and LineID and VisOrder)
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;//自動刪除沒有值的TableValue Line 不與畫面DBDataSource交互。
            FormSetting.MatrixSetting.TableKeyField = "LineId"; //Matrix行編號欄位
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";//查找資料的主編號欄位

            FormSetting.MatrixSetting.TableName = "@PELVIVIO_FF_FCT1";
            // Add is called last, once every MatrixSetting field for mtx_0 above has been
            // assigned.
            FormSetting.MatrixSetting.Add();

            #endregion
        }

        /// <summary>
        /// 对窗体控件进行初始化
        /// </summary>
        /// <param name="InitPar">初始化参数</param>
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // Fills the combo box in matrix column col_17 from the OCRN currency table, passing
            // DocCurrCod and CurrName as the columns to read.
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_0").Specific, "col_17", "DocCurrCod",
            "CurrName", "OCRN");
        }
    }
}
