/*
 * Survey-list form: FormInfoSetting gives it its form type and .srf layout, every save check
 * passes, and the init and edit-mode hooks do nothing. SetParentSelectRow keeps a parent form in
 * step with a grid row.
 */
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPbouiCOM;


namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 调查表管理组件对象
    /// </summary>
    public partial class B1Form_SurveyForm : SAPBoAddon.B1Form
    {
        /// <summary>
        /// 构造函数
        /// </summary>
        public B1Form_SurveyForm()
        {
            frm_ItemEvent += new SAPBoAddon.IB1FormEvents.B1ItemEventEventHandler(B1Form_SurveyForm_frm_ItemEvent);
        }
        protected override bool BeforeSaveCheckFormData()
        {
            // No checks are made, so any save goes ahead.
            return true;
        }

        protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {
        }

        /// <summary>
        /// 设置窗体设置对象属性值
        /// </summary>
        /// <param name="FormSetting">窗体设置对象</param>
        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            //窗体类型
            base.FormSetting.FormType = B1FormTypes.ado_PELVIVIO_FF_SurveyList;
            //srf窗体资源文件名
            base.FormSetting.FormFileName = "PELVIVIO_FF_SurveyForm.srf";
        }



        /// <summary>
        /// 初始化窗体
        /// </summary>
        /// <param name="InitPar">窗体初始化参数对象</param>
        protected override void InitializeForm(SAPBoAddon.B1FormInitializePar InitPar)
        {
        }


        /// <summary>
        /// 通知报价界面选择一行
        /// </summary>
        /// <param name="oForm"></param>
        /// <param name="row"></param>
        private void SetParentSelectRow(SAPbouiCOM.Form oForm, int row)
        {
            // Selects exactly one grid row, then moves the parent's data source to the same index.
            // The parent form and table come from this form's ParentUID and DataTable user data
            // sources. Row 3 in the grid sets Offset 3, so the grid and the data source must list
            // rows in the same order.
            SAPbouiCOM.Grid Grid = oForm.Items.Item("Grid").Specific;
            Grid.Rows.SelectedRows.Clear();
            Grid.Rows.SelectedRows.Add(row);
            SAPbouiCOM.Form ParentForm = SBOApp.Forms.Item(oForm.DataSources.UserDataSources.Item("ParentUID").Value);
            SAPbouiCOM.DBDataSource ParentDBS = ParentForm.DataSources.DBDataSources.Item(oForm.DataSources.UserDataSources.Item("DataTable").Value);
            ParentDBS.Offset = row;
        }
    }
}
