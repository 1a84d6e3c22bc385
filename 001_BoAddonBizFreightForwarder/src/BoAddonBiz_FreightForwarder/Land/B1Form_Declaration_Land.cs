/*
 * Drives a declaration form on top of B1Form_BaseOperationSon, with its header and matrix lines
 * kept in the tables named by the overrides. FormInfoSetting describes the matrix to the
 * framework. InitializeForm fills the combo boxes and runs the base setup. When the form is opened
 * from a parent form, it then copies data from the form named by the parent's ParentUID value,
 * which holds @PELVIVIO_LN_OBNO and @PELVIVIO_LN_BNO1. Header and line data are copied only in add
 * mode, while the package description is taken in every mode.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using SAPbouiCOM;
using SAPbobsCOM;
using SAPBoAddon;

namespace BoAddonBiz_FreightForwarder.Land
{
    /// <summary>
    /// 近洋报关单
    /// </summary>
    [BusinessBase.ControlB1Form(IsNew = true, FormType = "PELVIVIO_LN_ApplyCustoms")]
    public partial class B1Form_Declaration_Land : B1Form_BaseOperationSon
    {
        #region override override
        public override string FatherField
        {
            get { return "U_IsCustoms"; }
        }
        public override string FatherUDS { get { return "OATC_UID"; } }
        public override string ThisTableName { get { return "@PELVIVIO_LN_OATC"; } }
        public override string ThisSubTableName { get { return "@PELVIVIO_LN_ATC1"; } }
        /// <summary>
        /// These override values are read by B1Form_BaseOperationSon. ThisSubTableName2 returns
        /// null because this form has only one line table.
        /// </summary>
        public override string ThisSubTableName2 { get { return null; } }
        public override string ThisObjectCode { get { return "PELVIVIO_LN_ApplyCustoms"; } }
        #endregion

        #region const const
        /// <summary>
        /// 出运信息 Form UID
        /// </summary>
        private string FormUID_OBNO = string.Empty;
        #endregion

        #region Construct function(构造函数)
        /// <summary>
        /// Construct function(构造函数)
        /// </summary>
        public B1Form_Declaration_Land()
        {
            // Both handlers are attached once per instance, when the form object is constructed.
            frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Declaration_frm_ChooseFormListEvent);
            frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Declaration_frm_ItemEvent);
        }
        #endregion

        #region FormInfoSetting method


        /// <summary>
        /// FormInfoSetting method
        /// </summary>
        /// <param name="FormSetting"></param>
        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_LN_ApplyCustoms";
            FormSetting.FormFileName = "PELVIVIO_LN_ApplyCustomsForm.srf";

            FormSetting.AutoGetObjectNextNumber = true;

            //Matrix 名稱
            FormSetting.MatrixSetting.MtxUID = "mtx_0";
            //如果進入資料行的原始值為空時，可以自動下一行
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.MenuAddNewLine = false;

            // false  :選項視窗中設定的  【Matrix儲存時需要有行的資料】 才會被儲存
            // true :不用考慮選項視窗中的設定，無論如何  Matrix儲存時一定需要有行的資料
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;

            //系統自動編號欄位
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_12";
            FormSetting.MatrixSetting.AddLineAfterButtonPressed = true;
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;//存檔前，刪除空白行，相同物件合併
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;

            //設定 Matrix Table 中欄位名稱
            FormSetting.MatrixSetting.TableKeyField = "LineId";       // ((代表ERP關聯條件 LineId = LineId) && (MasterTable.Key == SubTable.LineID
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";     //VisOrder
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";     //代号

            //明細 UDT名稱
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_LN_ATC1";

            // Add commits the settings above as one matrix entry, so it has to come after every
            // MatrixSetting assignment.
            FormSetting.MatrixSetting.Add();//進入陣列設定關聯

        }

        /// <summary>
        /// InitializeForm method
        /// </summary>
        /// <param name="InitPar"></param>
        protected override void InitializeForm(SAPBoAddon.B1FormInitializePar InitPar)
        {
            SAPbobsCOM.Recordset oRecordSet = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);

            #region 初始化 下拉選單
            // Each combo box is looked up by item UID on the current form and filled from the
            // named table, using the given key and display columns.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("57"), "DocCurrCod", "CurrName"
               , "OCRN", "DocCurrCod", null, null, true, true, true);
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("75"), "Code", "Name"
                , "@PELVIVIO_FF_OTRM", "Code", null, null, true, true, true);
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("77"), "Code", "Name"
                , "@PELVIVIO_FF_BAMD", "Code", null, null, true, true, true);
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("69"), "Code", "Name"
                , "@PELVIVIO_FF_PAMD", "Code", null, null, true, true, true);
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("879"), "Code", "Name"
                , "@PELVIVIO_FF_QTRT", "Code", null, null, true, true, true);
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("885"), "Code", "Name"
                , "@PELVIVIO_FF_OSTM", "Code", null, null, true, true, true);

            // The two matrix combo columns, col_20 and col_16, are filled the same way from their
            // own tables.
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_0").Specific, "col_20", "Code"
                , "Name", "@PELVIVIO_FF_OSUC");
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_0").Specific, "col_16", "Code"
                , "Name", "@PELVIVIO_FF_OPRI");

            (CurrentForm.Items.Item("mtx_0").Specific as Matrix).AutoResizeColumns();
            #endregion

            // The base initialization runs after the combo boxes are filled, and the automatic
            // matrix line is added after that.
            base.InitializeForm(InitPar);
            Matrix_AutoAddLine();

            //父单据不为空，显示父单据内容
            if (!string.IsNullOrEmpty(InitPar.FatherFormUID))
            {
                // FatherFormUID may hold several UIDs separated by ';', and only the first is
                // used. For example, "A;B" gives "A".
                SAPbouiCOM.Form bnoCurrentForm = SBOApp.Forms.Item(InitPar.FatherFormUID.Split(';')[0]);
                // The parent's ParentUID value names the form that holds the source header. It is
                // stored in FormUID_OBNO and then used to fetch that form.
                this.FormUID_OBNO = bnoCurrentForm.DataSources.UserDataSources.Item("ParentUID").Value;
                SAPbouiCOM.Form bnoOldCurrentForm = SBOApp.Forms.Item(bnoCurrentForm.DataSources.UserDataSources.Item("ParentUID").Value);

                DBDataSource DBOBNO = bnoOldCurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_OBNO");
                DBDataSource DSThis = CurrentForm.DataSources.DBDataSources.Item(this.ThisTableName);

                // Copying is limited to add mode, so opening an existing document does not
                // overwrite its data.
                if (CurrentForm.Mode == SAPbouiCOM.BoFormMode.fm_ADD_MODE)
                {
                    // Both bill numbers are read from row 0 of the source header and written to
                    // row 0 of this header.
                    CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_OATC").SetValue("U_MainBill", 0, bnoOldCurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_OBNO").GetValue("U_MBLNumber", 0));
                    CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_OATC").SetValue("U_SplitBill", 0, bnoOldCurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_OBNO").GetValue("U_SBLNumber", 0));

                    //设置两个DBDataSource中的主键栏位对应关系
                    Dictionary<string, string> p_FixedValue = new Dictionary<string, string>();
                    // These are pairs of field names passed to CopyDBDS, because the matching
                    // fields have different names in the two header sources.
                    p_FixedValue.Add("U_TotalAmount", "U_CargoValue");
                    p_FixedValue.Add("U_TotalNumber", "U_Quantity");
                    p_FixedValue.Add("U_TotalWeight", "U_GrossWeight");
                    p_FixedValue.Add("U_TotalNetWeight", "U_BillingWeight");

                    // Fields listed here are left out of the header copy.
                    List<string> ItemsExceptCol = new List<string>();
                    ItemsExceptCol.Add("U_BaseEntry");	//更新时不复制base doctype相关栏位
                    ItemsExceptCol.Add("U_BaseSerial");
                    ItemsExceptCol.Add("U_Status");
                    ItemsExceptCol.Add("U_ref1");
                    ItemsExceptCol.Add("U_ref2");
                    ItemsExceptCol.Add("U_Remarks");

                    Utils.CopyDBDS(DBOBNO, DSThis, null, ItemsExceptCol, p_FixedValue, true);

                    DBDataSource DBOldChild = bnoOldCurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_BNO1");
                    DBDataSource DBChild = CurrentForm.DataSources.DBDataSources.Item(this.ThisSubTableName);

                    Dictionary<string, string> p_FixedValue1 = new Dictionary<string, string>();
                    p_FixedValue1.Add("U_ProductName", "U_CargoName");
                    p_FixedValue1.Add("U_ProducEName", "U_CargoEName");
                    // Clearing first removes any existing lines, including the one
                    // Matrix_AutoAddLine added, so only the copied rows remain.
                    DBChild.Clear();
                    Utils.CopyDBDS(DBOldChild, DBChild, null, null, p_FixedValue1, false);

                    // U_ContractNo is taken from the source line data at its current Offset, not
                    // from the source header.
                    DSThis.SetValue("U_ContractNo", DSThis.Offset, DBOldChild.GetValue("U_ConNumber", DBOldChild.Offset).Trim());

                    (CurrentForm.Items.Item("mtx_0").Specific as Matrix).LoadFromDataSource();
                }

                // This check sits outside the add-mode block, so a non-empty PackType overwrites
                // U_PackageDescription in any mode, while an empty one leaves it unchanged.
                if (!string.IsNullOrEmpty(bnoOldCurrentForm.DataSources.UserDataSources.Item("PackType").ValueEx))
                {
                    DSThis.SetValue("U_PackageDescription", DSThis.Offset, bnoOldCurrentForm.DataSources.UserDataSources.Item("PackType").ValueEx);
                }
            }
        }

        #endregion
    }
}
