/*
 * Configures a SAP Business One add-on form: FormInfoSetting fills the FormSetting object it
 * receives with the form type, screen definition file and a line matrix bound to a user table with
 * add and delete buttons, while the constructor subscribes an item event handler.
 */
using SAPBoAddon;
using System.Windows.Forms;

namespace BoAddonBiz_FreightForwarder
{
    public partial class B1Form_NumberRule : B1Form
    {
        protected override bool BeforeSaveCheckFormData()
        {
            // Returns true for any form data; no fields are checked here.
            return true;
        }
        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {

        }
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_NumberRule";
            FormSetting.FormFileName = "PELVIVIO_FF_NumberRuleForm.srf";

            FormSetting.MatrixSetting.MtxUID = "mtx_0";
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            // The same column col_f is also set as PrimaryLineCol below.
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_f";

            FormSetting.MatrixSetting.TableName = "@PELVIVIO_FF_NNM1";
            // LineId is used both as the table key and as the row display order.
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "LineId";
            FormSetting.MatrixSetting.AffectsFormModeAddRow = true;
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";

            FormSetting.MatrixSetting.addButtonUID = "add";
            FormSetting.MatrixSetting.delButtonUID = "del";

            
            // Add runs only after every matrix property above has been assigned.
            FormSetting.MatrixSetting.Add();

        }
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {

        }
        public B1Form_NumberRule()
            : base()
        {
            // Subscribing in the constructor attaches the handler once for each form instance.
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_NumberRule_frm_ItemEvent);
        }
    }
}
