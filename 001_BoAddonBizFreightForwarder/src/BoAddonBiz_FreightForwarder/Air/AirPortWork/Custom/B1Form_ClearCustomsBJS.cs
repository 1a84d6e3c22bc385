/*
 * Drives a customs clearance form over the @PELVIVIO_FF_OCTC table. The constructor wires four
 * form event handlers. After menu 1282 runs, a stored procedure is called with the business object
 * type and the transport type, and its serial number is written into the record along with the
 * current date. Saving is blocked until the customer field holds text. FormInfoSetting decides
 * which items are editable in new and find modes and for each record status.
 */
using System;
using System.Linq;
using SAPBoAddon.B1AddonBase;
using SAPBoAddon;
using SAPbouiCOM;
using SAPbobsCOM;
using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder.Air.AirPortWork.Custom
{
    #region Form about clear custom
    /// <summary>
    /// ListOf AIrPortWork Link FreightForwarder
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_FF_Clearance_BJS")]
    public partial class B1Form_ClearCustoms : B1Form
    {
        public B1Form_ClearCustoms()
        {
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_ClearCustoms_frm_ChooseFormListEvent);
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_ClearCustoms_frm_ItemEvent);
            this.frm_MenuEvent += new IB1FormEvents.B1MenuEventEventHandler(B1Form_ClearCustoms_frm_MenuEvent);
            this.frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_ClearCustoms_frm_FormDataEvent);
        }
        /// <summary>
        ///  新增模式下生成流水号并设置单据日期。
        /// </summary>
        /// <param name="pVal"></param>
        /// <param name="BubbleEvent"></param>
        void B1Form_ClearCustoms_frm_MenuEvent(B1MenuEvent pVal, ref bool BubbleEvent)
        {
            // Runs only after the menu action has finished, so the number and date go into the
            // blank record the action prepared rather than the one being left.
            if (!pVal.BeforeAction && pVal.MenuUID == "1282")
            {
                GetSerialNumberByProc(CurrentForm);
                // DBDataSource date fields take text in yyyyMMdd form, so the current date is
                // formatted that way.
                CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OCTC").SetValue("U_DocDate", 0, DateTime.Now.ToString("yyyyMMdd"));
            }
        }

        public void GetSerialNumberByProc(Form oForm)
        {
            string serialNumber = string.Empty;
            // get SerialNumber from process.
            SAPbobsCOM.Recordset rs = SAPBoAddon.B1Addon.b.SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);

            // Resolves the data source from the table bound to the browse-by item, so the values
            // are read from and written to the form's main table at its current offset.
            DBDataSource dbs = oForm.DataSources.DBDataSources.Item(oForm.Items.Item(oForm.DataBrowser.BrowseBy).Specific.DataBind.TableName);
            string transportType= dbs.GetValue("U_TransportType", dbs.Offset).Trim();          
            string tablename= oForm.BusinessObject.Type;            
            // Single quotes are doubled so each value stays inside its N'' literal; a transport
            // type of A'B is sent as N'A''B'.
            string Sql = string.Format("EXEC PELVIVIO_AL_GetSerialNumber N'{0}',N'{1}'  ", (tablename ?? string.Empty).Replace("'", "''"), transportType.Replace("'", "''"));
            rs.DoQuery(Sql);
            // If the procedure returns no rows, neither U_BaseSerial nor U_BaseEntry is touched
            // and both keep their earlier values.
            if (rs.RecordCount > 0)
            {
                serialNumber = rs.Fields.Item("SerNum").Value;
                dbs.SetValue("U_BaseSerial", dbs.Offset, serialNumber);
                //DocEntry                
                rs.DoQuery(@"SELECT AUTOKEY FROM [ONNM] WHERE ObjectCode = 'PELVIVIO_FF_BusinessOpera'");
                // U_BaseEntry is filled from the AUTOKEY that ONNM holds for object
                // PELVIVIO_FF_BusinessOpera, and only when a serial number was found.
                if (rs.RecordCount > 0)
                {
                    dbs.SetValue("U_BaseEntry", dbs.Offset, Convert.ToString(rs.Fields.Item("AUTOKEY").Value));
                }
            }
        }

        protected override bool BeforeSaveCheckFormData()
        {
            return CheckIsAllFilled();
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_Clearance_BJS";
            FormSetting.FormFileName = "PELVIVIO_FF_CustomsClearanceBJSForm.srf";
            // Items 35 and l_base are read-only while a new record is being entered.
            FormSetting.FormModeSetting.itmNewModeDisable = new string[] { "35", "l_base" };
            // The value of item 7 picks which of the status entries below applies to a browsed
            // record.
            FormSetting.FormModeSetting.StatusItemUID = "7";
            BrowseModeSetting browseMode = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            browseMode.Status = "P";//BP FORM STATUS
            browseMode.itmBrowseModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);
            // With status P, every item on the form is editable except those listed here.
            browseMode.itmBrowseModeDisable = new string[] { "3", "35", "l_base", "cmb_tt", "29", "111", "113", "123", "125" };

            browseMode = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            // Statuses R, C and D disable every form item, so those records can only be viewed.
            browseMode.Status = "R"; //BP FORM STATUS
            browseMode.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);

            browseMode = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            browseMode.Status = "C";//BP FORM STATUS
            browseMode.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);

            browseMode = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            browseMode.Status = "D";
            browseMode.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);

            // In find mode, only item 3 is enabled.
            FormSetting.FormModeSetting.itmFindModeEnable = new string[] { "3" };
        }

        
        #region 必填验证

        /// <summary>
        /// 必填验证
        /// </summary>
        /// <returns></returns>
        private bool CheckIsAllFilled()
        {
            EditText cardCodeEdit = this.CurrentForm.Items.Item("123").Specific;
            string cardCodeValue = cardCodeEdit.Value;
            // A value made only of spaces counts as missing; the error shows in the status bar and
            // the save is cancelled.
            if (cardCodeValue.Trim() == "")
            {
                this.SBOApp.StatusBar.SetText("[客户]缺失，请填写.", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error);
                return false;
            }
            return true;
        }
        #endregion
    }
    #endregion
}
