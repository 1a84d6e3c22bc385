/*
 * Runs the survey program document form, which has a header and two line matrices bound to the
 * @PELVIVIO_QS_QSP1 and @PELVIVIO_QS_QSP2 tables. FormInfoSetting registers both matrices with the
 * base form, including table, key and visual order columns and automatic new lines. InitializeForm
 * caches the matrix and data source objects in fields. Before saving, header fields are checked in
 * a fixed order, and the first empty one shows its message and stops the save; then CheckMatrix
 * decides. Entering add mode adds a matrix line automatically.
 */
using System.Windows.Forms;
using SAPbouiCOM;
using SAPBoAddon;
using System.Runtime.CompilerServices;
using Microsoft.CSharp.RuntimeBinder;

namespace BoAddonBiz_FreightForwarder
{
    partial class B1Form_SurveyProgram : B1Form
    {
        public B1Form_SurveyProgram()
        {
            // Routes this form's item events to B1Form_SurveyProgram_frm_ItemEvent.
            frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_SurveyProgram_frm_ItemEvent);
        }

        protected override bool BeforeSaveCheckFormData()
        {
            // Only the first failing check is reported, because each branch returns false. The
            // strings passed to ShowMessageInformation are message ids.
            if (IsSerialNumNull())
            {
                ShowMessageInformation("23");
                return false;
            }
            else if (IsSurProNameNull())
            {
                ShowMessageInformation("12");
                return false;
            }
            else if (IsRemarksNull())
            {
                ShowMessageInformation("11");
                return false;
            }
            else if (IsDocEntryNull())
            {
                ShowMessageInformation("1000004");
                return false;
            }
            else if (IsDocDateNull())
            {
                ShowMessageInformation("22");
                return false;
            }
            else if (IsDocDueDateNull())
            {
                ShowMessageInformation("24");
                return false;
            }
            else if (IsTaxDateNull())
            {
                ShowMessageInformation("9");
                return false;
            }
            else if (IsReferenceResourcesOneNull())
            {
                ShowMessageInformation("17");
                return false;
            }
            else if (IsReferenceResourcesTwoNull())
            {
                ShowMessageInformation("18");
                return false;
            }
            else
            {
                // Header fields all set, so the result depends only on the line check.
                if (!CheckMatrix()) return false;
                else return true;
            }
        }

        /// <summary>
        /// 窗体编辑模式变化
        /// </summary>
        /// <param name="frmEditMode"></param>
        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            switch (frmEditMode)
            {
                case frmItemEditMode.fe_AddMode:
                    // A new document starts with an empty line ready for input.
                    Matrix_AutoAddLine();
                    break;
            }
        }


        /// <summary>
        /// 窗体初始化设置
        /// </summary>
        /// <param name="FormSetting"></param>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = B1FormTypes.ado_PELVIVIO_QS_SurveyProgram;
            FormSetting.FormFileName = B1FormTypes.ado_PELVIVIO_QS_SurveyProgram + "Form.srf";
            // The base form fetches the next document number for new documents.
            FormSetting.AutoGetObjectNextNumber = true;
            // Setting 0 describes matrix "mtx_1", bound to table @PELVIVIO_QS_QSP2. Lines are
            // keyed by LineId and ordered by VisOrder. Lines with no value are deleted before
            // saving.
            FormSetting.MatrixSetting[0].MtxUID = "mtx_1";
            FormSetting.MatrixSetting[0].AutoAddNewLine = true;
            FormSetting.MatrixSetting[0].AutoLineKeyCol = "V_11";
            FormSetting.MatrixSetting[0].BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting[0].BeforeSaveFixDbDataSourceData = false;
            FormSetting.MatrixSetting[0].TableKeyField = "LineId";
            FormSetting.MatrixSetting[0].TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting[0].PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting[0].TableName = "@PELVIVIO_QS_QSP2";
            // Add is called before index 1 is used below, so the second setting has an entry to
            // configure.
            FormSetting.MatrixSetting.Add();


            FormSetting.AutoGetObjectNextNumber = true;
            // Setting 1 pairs the other matrix, "mtx_0", with @PELVIVIO_QS_QSP1, with the same
            // line rules as setting 0.
            FormSetting.MatrixSetting[1].MtxUID = "mtx_0";
            FormSetting.MatrixSetting[1].AutoAddNewLine = true;
            FormSetting.MatrixSetting[1].AutoLineKeyCol = "V_11";
            FormSetting.MatrixSetting[1].BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting[1].BeforeSaveFixDbDataSourceData = false;
            FormSetting.MatrixSetting[1].TableKeyField = "LineId";
            FormSetting.MatrixSetting[1].TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting[1].PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting[1].TableName = "@PELVIVIO_QS_QSP1";
            FormSetting.MatrixSetting.Add();
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // Matrix and data source pairs follow FormInfoSetting: mtx_0 goes with QSP1 and mtx_1
            // with QSP2.
            mtx_fct1 = CurrentForm.Items.Item("mtx_0").Specific as SAPbouiCOM.Matrix;
            dbds_SurveyProgram = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_QS_QSP1");
            mtx_fct2 = CurrentForm.Items.Item("mtx_1").Specific as SAPbouiCOM.Matrix;
            dbds_SurveyProgram2 = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_QS_QSP2");
        }

        /// <summary>
        /// Set in InitializeForm; the matrix "mtx_0".
        /// </summary>
        private SAPbouiCOM.Matrix mtx_fct1;
        private SAPbouiCOM.DBDataSource dbds_SurveyProgram;
        /// <summary>
        /// Set in InitializeForm; the matrix "mtx_1".
        /// </summary>
        private SAPbouiCOM.Matrix mtx_fct2;
        private SAPbouiCOM.DBDataSource dbds_SurveyProgram2;
    }
}
