/*
 * Assigns a key to a customs cargo record and checks the record before it is saved.
 * BeforeSaveCheckFormData first computes the next numeric Code for @PELVIVIO_FF_OCUC and, in add
 * mode, writes it into row 0 of that data source. It then runs six required-field checks in a
 * fixed order. The item event handler, FormEditModeChange and InitializeForm all have empty
 * bodies.
 */
using System;
using System.Linq;
using SAPbobsCOM;
using System.Xml.Serialization;
using System.Xml.XPath;
using System.ServiceModel;
using System.ServiceModel.Activation;
using System.ServiceModel.Dispatcher;
using SAPbouiCOM;
using SAPBoAddon;
using SAPBoAddon.B1Assistant;
using B1AddonBase = SAPBoAddon.B1AddonBase;
using BoAddonBiz_FreightForwarder.Cost;

namespace BoAddonBiz_FreightForwarder
{
    partial class B1Form_CustomsCargo : SAPBoAddon.B1Form
    {
        protected override bool BeforeSaveCheckFormData()
        {


            Recordset RecordsetPassFee = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // isnull turns an empty table into 0, so the first record gets Code 1. With a highest
            // Code of 41, the next one is 42.
            RecordsetPassFee.DoQuery("select isnull(max(cast(Code as int)),0) as MAX from [@PELVIVIO_FF_OCUC]");
            int intCode = 1;
            if (RecordsetPassFee.Fields.Item("MAX").Value.ToString().Trim().Length > 0)
            {
                intCode = Convert.ToInt32(RecordsetPassFee.Fields.Item("MAX").Value.ToString().Trim()) + 1;
            }

            // 设置table中的Code
          

            if (CurrentForm.Mode == SAPbouiCOM.BoFormMode.fm_ADD_MODE)
                CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OCUC").SetValue("Code", 0, intCode.ToString());


            // The Code is written before any check runs, so it stays in the data source even when
            // a check rejects the save. Checks stop at the first failure, which shows its message
            // number and returns false to block the save.
            if (IsItemCodeNull())
            {
                ShowMessageInformation("222"); return false;
            }


            if (IsItemNameNull())
            {
                ShowMessageInformation("6"); return false;
            }
            if (IsItemEnlishNameNull())
            {
                ShowMessageInformation("8"); return false;
            }
            if (IsConditionNull())
            {
                ShowMessageInformation("16"); return false;
            }
            if (IsFactorNull())
            {
                ShowMessageInformation("18"); return false;
            }
            if (IsDocEntryNull())
            {
                ShowMessageInformation("22"); return false;
            }

            return true;
        }

        public B1Form_CustomsCargo()
        {
            base.frm_ItemEvent += new SAPBoAddon.IB1FormEvents.B1ItemEventEventHandler(B1Form_CustomsCargo_frm_ItemEvent);
          
        }

        void B1Form_CustomsCargo_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
        }


        override protected void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {
        }

        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_CustomsCargo";
            // The layout file name is the form type plus "Form.srf". This override does not call
            // base.FormInfoSetting.
            FormSetting.FormFileName = "PELVIVIO_FF_CustomsCargo".ToString() + "Form.srf";
        }

        protected override void InitializeForm(SAPBoAddon.B1FormInitializePar InitPar)
        {
        }
    }
}
