/*
 * Declares the storage-out form of type PELVIVIO_FF_Storage_Out_BJS. The class attribute and
 * FormInfoSetting give the same form type, and FormInfoSetting also names the .srf layout file.
 * The constructor hooks the form's item events, and the pre-save check always returns true.
 */
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPbouiCOM;
using SAPbobsCOM;
using SAPBoAddon;
namespace BoAddonBiz_FreightForwarder.Air.AirPortWork.Warehouse
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_FF_Storage_Out_BJS")]
    partial class B1Form_Warehouse_Out : B1Form
    {
        protected override bool BeforeSaveCheckFormData()
        {
            return true;
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            // Same value as the FormType given in the class attribute on this class.
            FormSetting.FormType = "PELVIVIO_FF_Storage_Out_BJS";
            FormSetting.FormFileName = "PELVIVIO_FF_StorageBJSOutForm.srf";
           
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
           
        }


        public B1Form_Warehouse_Out()
        {
            this.frm_ItemEvent +=B1Form_Warehouse_Out_frm_ItemEvent;

         
        }
    }
    /// <summary>
    /// Holds a document entry and a line id, both as strings.
    /// </summary>
    class Cargo
    {
        /// <summary>
        /// 单据号
        /// </summary>
        public string DocEntry { set; get; }
        /// <summary>
        /// 行号
        /// </summary>
        public string LineId { set; get; }
    }
}
