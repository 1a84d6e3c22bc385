/*
 * Validates and configures a survey-result document form built on B1Form. The constructor
 * subscribes item and menu handlers. FormInfoSetting fixes the form type, screen file and matrix
 * behaviour before the form exists, and InitializeForm then caches the matrix and its line data
 * source from the created form. Before a save, BeforeSaveCheckFormData runs a chain of header
 * checks and ends with the matrix check. Switching into add mode appends a matrix line.
 */
using System.Windows.Forms;
using SAPBoAddon;
using SAPbouiCOM;
using SAPbobsCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    partial class B1Form_SurverResult : B1Form
    {
        /// <summary>
        /// Matrix with UID "mtx_0", assigned in InitializeForm and null until that runs.
        /// </summary>
        Matrix mtx_fct1;
        DBDataSource dbds_SurverResult;


        #region 表单前台按钮点击之前校验自定义用户控件的数据是否完整正确
        /// <summary>
        /// Checks run in a fixed order and stop at the first failure: that field's message code is
        /// shown and false is returned, so the user sees one message per save attempt. Only when
        /// every header check passes is the result of CheckMatrix returned. For example, with the
        /// serial number filled but the card code empty, the user gets message "1000004" and no
        /// later check runs.
        /// </summary>
        protected override bool BeforeSaveCheckFormData()
        {
            if (IsSerialNumNull())
            {
                // The argument is a message code, not display text, and is passed to
                // ShowMessageInformation as is.
                ShowMessageInformation("23");
                return false;
            }
            if (IsCardCodeNull())
            {
                ShowMessageInformation("1000004");
                return false;
            }
            if (IsCardNameNull())
            {
                ShowMessageInformation("16");
                return false;
            }
            if (IsPhoneNull())
            {
                ShowMessageInformation("15");
                return false;
            }
            if (IsReadDateNull())
            {
                ShowMessageInformation("21");
                return false;
            }
            if (IsSurProcodeNull())
            {
                ShowMessageInformation("37");
                return false;
            }
            if (IsSurProNameNull())
            {
                ShowMessageInformation("12");
                return false;
            }
            if (IsDocDateNull())
            {
                ShowMessageInformation("26");
                return false;
            }
            if (IsDocDueDateNull())
            {
                ShowMessageInformation("24");
                return false;
            }
            if (IsTaxDateNull())
            {
                ShowMessageInformation("25");
                return false;
            }
            if (IsSureryDateNull())
            {
                ShowMessageInformation("31");
                return false;
            }
            if (IsReferenceResourcesOneNull())
            {
                ShowMessageInformation("1000010");
                return false;
            }
            if (IsReferenceResourcesTwoNull())
            {
                ShowMessageInformation("1000009");
                return false;
            }
            if (IsCntctCodeNull())
            {
                ShowMessageInformation("1000002");
                return false;
            }
            if (IsRemarksNull())
            {
                ShowMessageInformation("11");
                return false;
            }
            // All header fields are checked before any matrix row is looked at.
            return CheckMatrix();

        }
        #endregion

        /// <summary>
        /// Handlers are attached here, so events reach them from construction onward.
        /// </summary>
        public B1Form_SurverResult()
        {
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_SurverResult_frm_ItemEvent);
            this.frm_MenuEvent += new IB1FormEvents.B1MenuEventEventHandler(B1Form_SurverResult_frm_MenuEvent);

        }


        #region 菜单点击事件
        private void B1Form_SurverResult_frm_MenuEvent(B1AddonBase.B1MenuEvent pVal, ref bool BubbleEvent)
        {
        }
        #endregion

        #region 表单模式改变
        /// <summary>
        /// Only add mode does any work; browse mode and every other mode fall through without
        /// action.
        /// </summary>
        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            switch (frmEditMode)
            {
                case frmItemEditMode.fe_AddMode:
                    // Gives a new document a line ready for input in the matrix.
                    this.Matrix_AutoAddLine();
                    break;
                case frmItemEditMode.fe_BrowseMode:
                    break;
                default:
                    break;
            }
        }
        #endregion

        #region 表单初始化前18行默认的（修改）
        /// <summary>
        /// Runs before the form is created, so the values set here decide which screen file loads
        /// and how the matrix is handled.
        /// </summary>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = B1FormTypes.ado_PELVIVIO_QS_SurveyResult;
            // The file name is the form type plus "Form.srf", so both change together if the type
            // constant changes.
            FormSetting.FormFileName = B1FormTypes.ado_PELVIVIO_QS_SurveyResult + "Form.srf";
            //A:自动获取单号
            FormSetting.AutoGetObjectNextNumber = true;

            //B:自动化：自动加行，自动行编辑键，保存前自动删除无数据行保存前数据源同步=============================
            FormSetting.MatrixSetting.MtxUID = "mtx_0";
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.AutoLineKeyCol = "V_11";
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            // False here, unlike the packing form, so matrix data is not forced into the bound
            // data source before saving.
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;//保存之前是否要强制同步矩阵的数据,绑定的数据源
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_QS_QSR1";
            // Registers the matrix settings; every matrix property above is assigned before this
            // call.
            FormSetting.MatrixSetting.Add();
            //===============================================================================
        }
        #endregion

        #region 初始化表单 （修改）
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // "mtx_0" and "@PELVIVIO_QS_QSR1" must match the names set in FormInfoSetting, or the
            // form's matrix and line table are not found.
            this.mtx_fct1 = (Matrix)CurrentForm.Items.Item("mtx_0").Specific;
            this.dbds_SurverResult = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_QS_QSR1");
        }
        #endregion
    }
}
