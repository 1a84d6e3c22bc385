/*
 * Drives the fee scenario form. Its header sits in @PELVIVIO_FF_OFEE, its fee items in matrix
 * mtx_1 (table @PELVIVIO_FF_FEE1) and its execution conditions in mtx_2 (table @PELVIVIO_FF_FEE2).
 * The base form calls the overrides here to configure both matrices, fill their combo boxes, stamp
 * a date and a first line on entering add mode, and refuse saving without a name. Row adding and
 * deleting run through the menu handler, not the base class's automatic line settings. Each
 * condition row is tied to a fee item by copying that item's col_f value into the condition's
 * col_lineid.
 */
using System;
using SAPbouiCOM;
using SAPbobsCOM;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;
using B1Assistant = SAPBoAddon.B1Assistant;
using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 费用方案
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = B1MenuTypes.ado_PELVIVIO_FF_FEEScenario)]
    partial class B1Form_FeeSolution : B1Form
    {
        public B1Form_FeeSolution()
        {
            frm_ItemEvent += new SAPBoAddon.IB1FormEvents.B1ItemEventEventHandler(B1Form_FeeScenario_frm_ItemEvent);
            frm_ChooseFormListEvent += new SAPBoAddon.IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_FeeScenario_frm_ChooseFormListEvent);
            frm_MenuEvent += new SAPBoAddon.IB1FormEvents.B1MenuEventEventHandler(B1Form_FeeScenario_frm_MenuEvent);
        }

        private BoFormMode CurrentMode;
        /// <summary>
        /// Shows a prompt and returns false when item 6 is empty or only whitespace, which blocks
        /// the save. Any other value passes.
        /// </summary>
        protected override bool BeforeSaveCheckFormData()
        {
            if (string.IsNullOrEmpty(B1Assistant.Item.GetValue(CurrentForm, "6").ToString().Trim()))
            {
                SBOApp.MessageBox("请给此费用方案一个名称，方便日后的使用。");
                return false;
            }
            return true;
        }
        /// <summary>
        /// Only add mode is handled. The header's U_DocDate at the current offset gets today's date
        /// as an eight-digit yyyyMMdd string, and mtx_1 gets one starting line. Other modes leave
        /// the form unchanged.
        /// </summary>
        protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {
            switch (frmEditMode)
            {
                case frmItemEditMode.fe_AddMode:
                    DBDataSource m_dbds = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OFEE");
                    //设置修改日期
                    m_dbds.SetValue("U_DocDate", m_dbds.Offset, System.DateTime.Now.ToString("yyyyMMdd"));
                    //添加一行数据供操作
                    B1Assistant.Matrix.AutoAddNewLine(CurrentForm, "mtx_1", "col_f", "@PELVIVIO_FF_FEE1", -1);
                    break;
            }
        }
        /// <summary>
        /// Both matrix blocks reuse one MatrixSetting object. Values are set for mtx_1 and
        /// registered by Add, then overwritten for mtx_2 and registered again, so each block needs
        /// its own Add before the next MtxUID is set. Automatic and menu line adding are off for
        /// both, which is why the menu handler adds rows itself.
        /// </summary>
        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            FormSetting.FormType = B1MenuTypes.ado_PELVIVIO_FF_FEEScenario;
            // This yields PELVIVIO_FF_FEEScenarioForm.srf, so the constant's value must match the
            // form file name.
            FormSetting.FormFileName = B1MenuTypes.ado_PELVIVIO_FF_FEEScenario.ToString() + "Form.srf";
            FormSetting.AutoGetObjectNextNumber = true;
            FormSetting.MatrixSetting.MtxUID = "mtx_1";
            //没有数据不允许保存
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            //新增后自动添加一行
            FormSetting.MatrixSetting.AutoAddNewLine = false;
            //添加菜单新增一行
            FormSetting.MatrixSetting.MenuAddNewLine = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_2";
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = true;
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_FF_FEE1";
            FormSetting.MatrixSetting.Add();
            FormSetting.MatrixSetting.MtxUID = "mtx_2";
            //新增后自动添加一行
            FormSetting.MatrixSetting.AutoAddNewLine = false;
            //添加菜单新增一行
            FormSetting.MatrixSetting.MenuAddNewLine = false;
            // This key column must match the one AddRow passes to AutoAddNewLine for mtx_2.
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_15";
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = true;
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_FF_FEE2";
            FormSetting.MatrixSetting.Add();
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            //初始化列表
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_1").Specific, "col_12", "Code", "Name", "@PELVIVIO_FF_CATY");
            // Category choices come from the code and name pairs of @PELVIVIO_FF_CATY, currency
            // choices from the platform's currency table OCRN.
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_2").Specific, "col_17", "DocCurrCod", "CurrName", "OCRN");
        }
        /// <summary>
        /// Acts only in the before phase. Setting BubbleEvent to false stops the platform's own
        /// handling of menus 1292 and 1293, so the add-on's add or delete is the only one that
        /// runs. Other items or menu IDs pass through unchanged.
        /// </summary>
        void B1Form_FeeScenario_frm_MenuEvent(SAPBoAddon.B1AddonBase.B1MenuEvent pVal, ref bool BubbleEvent)
        {

            if (pVal.BeforeAction)
            {
                if (pVal.ItemUID == "mtx_1" && pVal.MenuUID == "1292")
                {
                    B1Assistant.Matrix.AutoAddNewLine(CurrentForm, "mtx_1", "col_f", "@PELVIVIO_FF_FEE1", -1);
                    BubbleEvent = false;
                }
                if (pVal.ItemUID == "mtx_1" && pVal.MenuUID == "1293")
                {
                    DeleteRow();
                    BubbleEvent = false;
                }
                //费用方案2附加条件界面下的扩展操作，增加和删除行
                if (pVal.ItemUID == "mtx_2" && pVal.MenuUID == "1292")
                {
                    AddRow();
                    // The row is added here only, not again by the platform.
                    BubbleEvent = false;
                }
                if (pVal.ItemUID == "mtx_2" && pVal.MenuUID == "1293")
                {
                    // Removes the matrix row and its line in @PELVIVIO_FF_FEE2 together, matched
                    // on Lineid, so screen and data source stay aligned.
                    B1Assistant.Matrix.DeleteRowAndDbdsLine(CurrentForm, "@PELVIVIO_FF_FEE2", "Lineid", "mtx_2", "col_f", pVal.Row);
                    BubbleEvent = false;
                }
            }
        }
        /// <summary>
        /// 添加一行
        /// </summary>
        private void AddRow()
        {
            // No condition row is added while the form is in find mode.
            if (CurrentForm.Mode == BoFormMode.fm_FIND_MODE) return;
            Matrix m1 = CurrentForm.Items.Item("mtx_1").Specific;
            Matrix m2 = CurrentForm.Items.Item("mtx_2").Specific;
            //获取被选中行的
            int r = m1.GetNextSelectedRow();
            // The code treats a zero or negative row as no fee item chosen in mtx_1, because its
            // rows start at 1.
            if (r <= 0)
            {
                SBOApp.MessageBox("请选择要为哪一个费用项添加执行条件。");
                return;
            }
            string feeItemID = string.Empty;
            dynamic cell = m1.GetCellSpecific("col_f", r);
            feeItemID = cell.Value;
            // The code treats -1 as no line added and returns without writing anything.
            int newRow = B1Assistant.Matrix.AutoAddNewLine(CurrentForm, "mtx_2", "col_f", "@PELVIVIO_FF_FEE2", -1, "Lineid", "Lineid", true, "col_15");
            if (newRow == -1) return;
            //获取最新插入行的唯一ID，为行的唯一编号设置
            cell = m2.GetCellSpecific("col_lineid", newRow);
            //设置唯一值
            cell.Value = feeItemID;
        }
    }
}
