/*
 * Drives a SAP Business One user form for a customs application record whose header values go to
 * the @PELVIVIO_FF_OATC data source. FormInfoSetting declares which items are locked in new mode,
 * in find mode and for each browse status. After the Add menu action, GetSerialNumberByProc fills
 * U_BaseSerial from a stored procedure and U_BaseEntry from the ONNM key of another object, and
 * the document date is then set. Before saving, CheckIsAllFilled requires item 123 to be
 * non-blank.
 */
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;
using SAPbobsCOM;
using SAPbouiCOM;
using System;

namespace BoAddonBiz_FreightForwarder.Air.AirPortWork.Custom
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_FF_ApplyCustoms_BJS")]
    public partial class B1Form_ApplyCustoms : SAPBoAddon.B1Form
    {
        /// <summary>
        /// The result of CheckIsAllFilled is passed straight back, so a blank item 123 is the only
        /// case in which this check reports false.
        /// </summary>
        protected override bool BeforeSaveCheckFormData()
        {
            return CheckIsAllFilled();
        }

        protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {
        }
        /// <summary>
        /// Status P lists every item from the form XML as enabled and then lists nine UIDs as
        /// disabled. Statuses R, C and D list every item as disabled. Each
        /// BrowseModeSettingList.Add call returns a new entry, and st is pointed at it before it is
        /// filled.
        /// </summary>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_ApplyCustoms_BJS";
            FormSetting.FormFileName = "PELVIVIO_FF_ApplyCustomsBJSForm" + ".srf";
            FormSetting.FormModeSetting.itmNewModeDisable = new string[]
						{ 
                        "35",
                        "l_base",
                        };
            // Item 7 is named as the status item that goes with the Status codes set below.
            FormSetting.FormModeSetting.StatusItemUID = "7";

            BrowseModeSetting st = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            st.Status = "P";
            st.itmBrowseModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true);
            st.itmBrowseModeDisable
              = new string[] { "3", 
                        "35",
                        "l_base",
                        "cmb_tt",
                    "29",
                    "111",
                    "113",
                    "123",
                    "125"};
            st = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            st.Status = "R";
            st.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true);
            st = FormSetting.FormModeSetting.BrowseModeSettingList.Add();

            st.Status = "C";
            st.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true);

            st = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            st.Status = "D";
            st.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true);
            FormSetting.FormModeSetting.itmFindModeEnable
                = new string[] { "3" };


        }

        public B1Form_ApplyCustoms()
        {
            frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_ApplyCustoms_frm_ChooseFormListEvent);
            frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_ApplyCustoms_frm_ItemEvent);
            frm_MenuEvent += new IB1FormEvents.B1MenuEventEventHandler(B1Form_ApplyCustoms_frm_MenuEvent);
            frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_ApplyCustoms_frm_FormDataEvent);
        }

        private void B1Form_ApplyCustoms_frm_MenuEvent(SAPBoAddon.B1AddonBase.B1MenuEvent pVal, ref bool BubbleEvent)
        {
            // Before-action menu events are ignored, so values are written only once the menu
            // action has run.
            if (!pVal.BeforeAction)
            {
                switch (pVal.MenuUID)
                {
                    // In SAP Business One, menu "1282" is Add (new document). The serial number is
                    // fetched only after the new empty record exists; the document date is set
                    // to today in yyyyMMdd format with it.
                    case "1282":
                        GetSerialNumberByProc(CurrentForm);
                        CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OATC").SetValue("U_DocDate", 0, DateTime.Now.ToString("yyyyMMdd"));
                        break;
                }

            }
        }

        /// <summary>
        /// Reads U_TransportType at the header's current offset and passes it, with the form's
        /// business object type, to PELVIVIO_AL_GetSerialNumber. The SerNum column of the first
        /// returned row is written into U_BaseSerial. If the procedure returns no rows, neither
        /// U_BaseSerial nor U_BaseEntry is changed.
        /// </summary>
        public void GetSerialNumberByProc(SAPbouiCOM.Form oForm)
        {
            System.String strNumberType = System.String.Empty;
            SAPbouiCOM.DBDataSource BaseDBDataSource;
            SAPbobsCOM.Recordset objRs = (SAPbobsCOM.Recordset)SAPBoAddon.B1Addon.b.SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            // The header data source is found through the table bound to the BrowseBy item, so the
            // form's BrowseBy must name an item bound to a DB table.
            BaseDBDataSource = oForm.DataSources.DBDataSources.Item(oForm.Items.Item(oForm.DataBrowser.BrowseBy).Specific.DataBind.TableName);

            string TransportType = BaseDBDataSource.GetValue("U_TransportType", BaseDBDataSource.Offset).Trim();
            string ObjectCode = oForm.BusinessObject.Type;
            // Single quotes are doubled before the values go inside the N'' literals, so a
            // transport type of O'A is sent as N'O''A'.
            System.String sqlStr = System.String.Format("EXEC PELVIVIO_AL_GetSerialNumber N'{0}',N'{1}'  ", ObjectCode.Replace("'", "''"), TransportType.Replace("'", "''"));

            objRs.DoQuery(sqlStr);
            if (objRs.RecordCount > 0)
            {
                strNumberType = (string)objRs.Fields.Item("SerNum").Value;
                BaseDBDataSource.SetValue("U_BaseSerial", BaseDBDataSource.Offset, strNumberType);//基础编号

                // U_BaseEntry takes the next key of the PELVIVIO_FF_BusinessOpera object, not of
                // this form's object. It is written only when a serial number came back.
                objRs.DoQuery(string.Format("SELECT AUTOKEY FROM [ONNM] WHERE ObjectCode = 'PELVIVIO_FF_BusinessOpera'"));

                if (objRs.RecordCount > 0)
                {
                    // AUTOKEY is written through Convert.ToString, so a numeric key is stored as
                    // its decimal text.
                    BaseDBDataSource.SetValue("U_BaseEntry", BaseDBDataSource.Offset, Convert.ToString(objRs.Fields.Item("AUTOKEY").Value));
                }
            }
        }

        /// <summary>
        /// 全部控件是否有填写
        /// </summary>
        private bool CheckIsAllFilled()
        {
            SAPbouiCOM.EditText ProjectName = CurrentForm.Items.Item("123").Specific;
            string strProjectName = ProjectName.Value;
            // Trim makes a value of only spaces count as empty: "  " trims to "", the error goes
            // to the status bar and false is returned.
            if (strProjectName.Trim() == "")
            {
                SBOApp.StatusBar.SetText("[客户]缺失，请填写.", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Enables six of the items that status P lists as disabled; items 3, 35 and l_base keep
        /// their current state.
        /// </summary>
        private void ReleaseTheItem()
        {
            CurrentForm.Items.Item("123").Enabled = true;
            CurrentForm.Items.Item("29").Enabled = true;
            CurrentForm.Items.Item("111").Enabled = true;
            CurrentForm.Items.Item("113").Enabled = true;
            CurrentForm.Items.Item("125").Enabled = true;
            CurrentForm.Items.Item("cmb_tt").Enabled = true;
        }
    }
}
