/*
 * Configures the sea-freight packing form: its object and table names, its screen file and how its
 * line matrix behaves. It derives from B1Form_BaseOperationSon and overrides read-only properties
 * with fixed table, field and object names. The base setting step runs between choosing the screen
 * and setting up the matrix. The constructor attaches item and choose-from-list handlers, and the
 * nested Packing class groups box type, box code and seal code.
 */
using System.Windows.Forms;
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPbobsCOM;
using SAPBoAddon;
using SAPbouiCOM;

namespace BoAddonBiz_FreightForwarder.Sea
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_SE_Packing")]
    public partial class B1Form_Packing : B1Form_BaseOperationSon
    {
        /// <summary>
        /// Plain holder for one packing line's three text values, with no behaviour.
        /// </summary>
        private class Packing
        {
            /// <summary>
            /// 包装类型
            /// </summary>
            public string BoxType { get; set; }
            /// <summary>
            /// 装箱号
            /// </summary>
            public string BoxCode { get; set; }
            /// <summary>
            /// 铅封号
            /// </summary>
            public string SealCode { get; set; }
        }
        #region 自定义属性
        /// <summary>
        /// Expression-bodied overrides return the same constant each time they are read.
        /// </summary>
        public override string ThisSubTableName => "@PELVIVIO_SE_PCK1";
        public override string ThisSubTableName2 => "@PELVIVIO_SE_PCK2";
        public override string FatherField => "U_IsBox";
        public override string FatherUDS => "OPCK_UID";
        public override string ThisTableName => "@PELVIVIO_SE_OPCK";
        public override string ThisObjectCode => "PELVIVIO_SE_Packing";
        #endregion

        #region  表单预设置
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            // This form type, the ControlB1Form attribute and ThisObjectCode all use
            // "PELVIVIO_SE_Packing"; changing one alone leaves them out of step.
            FormSetting.FormType = "PELVIVIO_SE_Packing";
            FormSetting.FormFileName = "PELVIVIO_SE_PackingForm.srf";
            // Base settings run after type and file are assigned and before the matrix block, so
            // the matrix assignments below come after anything the base sets on the same object.
            base.FormInfoSetting(FormSetting);
            //B:自动化：自动加行，自动行编辑键，保存前自动删除无数据行保存前数据源同步=============================
            FormSetting.MatrixSetting.MtxUID = "mtx_0";
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.MenuAddNewLine = true;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_5";
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            // True here, unlike the survey form, so matrix contents are synced into the data
            // source before saving.
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = true;//保存之前是否要强制同步矩阵的数据
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            // The matrix table is the same as ThisSubTableName.
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_SE_PCK1";
            FormSetting.MatrixSetting.Add();
        }
        #endregion
        /// <summary>
        /// Handlers are attached at construction, before any event can arrive.
        /// </summary>
        public B1Form_Packing()
        {
            this.frm_ItemEvent += B1Form_Packing_frm_ItemEvent;
            this.frm_ChooseFormListEvent += B1Form_Packing_frm_ChooseFormListEvent;
        }
    }


}
