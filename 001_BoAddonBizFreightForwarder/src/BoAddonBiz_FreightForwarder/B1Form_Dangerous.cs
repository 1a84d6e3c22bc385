/*
 * Gives a new record of @PELVIVIO_FF_ODCM the next numeric Code just before it is saved, by
 * reading the highest existing Code as an integer and adding one. In any other form mode the save
 * goes ahead unchanged. The remaining overrides set the form type and screen file and leave
 * edit-mode and initialization handling empty.
 */
using SAPbobsCOM;
using SAPbouiCOM;
using System;
using System.Linq;

namespace BoAddonBiz_FreightForwarder
{
    class B1Form_Dangerous : SAPBoAddon.B1Form
    {
        protected override bool BeforeSaveCheckFormData()
        {
            if (CurrentForm.Mode != SAPbouiCOM.BoFormMode.fm_ADD_MODE) return true;
            dynamic 查询 = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            查询.DoQuery("select max(CAST(Code AS INT)) as MAX from [@PELVIVIO_FF_ODCM]");
            int code = 1;
            // If the MAX text is empty, code stays 1; otherwise a highest Code of 41, for example,
            // gives 42.
            if (查询.Fields.Item("MAX").Value.ToString().Trim().Length > 0)
            {
                code = Convert.ToInt32(查询.Fields.Item("MAX").Value.ToString().Trim()) + 1;
            }
            ((DBDataSource)CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_ODCM")).SetValue("Code", 0, code.ToString());
            return true;
        }

        protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {

        }

        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_Dangerous";
            FormSetting.FormFileName = "PELVIVIO_FF_Dangerous" + "Form.srf";
        }

        protected override void InitializeForm(SAPBoAddon.B1FormInitializePar InitPar)
        {

        }
    }
}
