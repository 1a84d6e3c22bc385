/*
 * Drives the storage form of a freight operation. It gives the shared operation base class the
 * header table @PELVIVIO_FF_OSTG, the cargo-line table @PELVIVIO_FF_STG1 and the parent flag and
 * user data source names. It also sets which items can be edited in each mode and status.
 * InitializeForm runs the base setup, then fills the category combo box and the user list.
 * GetSerialNumberByProc fills the header's serial and base entry from the database. UpdateBO
 * writes the first cargo line's ATA back to the @PELVIVIO_FF_OBNO record named by U_BaseEntry.
 */
using System;
using SAPBoAddon;
using SAPbouiCOM;
using SAPbobsCOM;
using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_FF_Storage")]
    public partial class B1Form_Storage : B1Form_BaseOperationSon
    {
        #region Variable

        bool IsNew = false;
        int CargoCurrentOffset = 0;

        public override string FatherField
        {
            get
            {
                return "U_IsWarehouse";
            }
        }
        public override string FatherUDS
        {
            get
            {
                return "OSTG_UID";
            }
        }
        public override string ThisTableName
        {
            get
            {
                return "@PELVIVIO_FF_OSTG";
            }
        }
        public override string ThisObjectCode
        {
            get
            {
                return "PELVIVIO_FF_Storage";
            }
        }
        public override string ThisSubTableName
        {
            get
            {
                return "@PELVIVIO_FF_STG1";
            }
        }
        public override string ThisSubTableName2
        {
            get
            {
                return null;
            }
        }

        #endregion

        public B1Form_Storage()
        {
            // Handlers for item, choose-from-list and form data events are attached once for each
            // instance, in the constructor.
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Storage_frm_ItemEvent);
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Storage_frm_ChooseFormListEvent);
            this.frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_Storage_frm_FormDataEvent);
        }

        /// <summary>
        /// Runs on each edit mode change, so the counters in CargoLine and CargoTal are recomputed
        /// whenever the mode switches.
        /// </summary>
        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            //刷新行号，总行数信息
            Utils.ShowDBDSNum(this.CurrentForm, "@PELVIVIO_FF_STG1", 0, "CargoLine", "CargoTal");
        }

        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_Storage";
            FormSetting.FormFileName = "PELVIVIO_FF_StorageForm.srf";
            FormSetting.AutoGetObjectNextNumber = false;
            // In add mode every item found in the form XML is enabled, except the UIDs listed on
            // the next line.
            FormSetting.FormModeSetting.itmNewModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);

            FormSetting.FormModeSetting.itmNewModeDisable = new string[] { "17", "l_base", "3", "11" };
            FormSetting.FormModeSetting.StatusItemUID = "7";

            // Browse rules are kept for each value of status item "7". For status P all items are
            // enabled except the listed ones. For R, C and D every item from the form XML is
            // disabled.
            SAPBoAddon.BrowseModeSetting oBrowseSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            oBrowseSetting.Status = "P";
            oBrowseSetting.itmBrowseModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);
            oBrowseSetting.itmBrowseModeDisable = new string[] { "3", "17", "l_base", "13", "Previous", "Next", "Survey" };

            oBrowseSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            oBrowseSetting.Status = "R";
            oBrowseSetting.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);


            oBrowseSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            oBrowseSetting.Status = "C";
            oBrowseSetting.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);

            oBrowseSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            oBrowseSetting.Status = "D";
            oBrowseSetting.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);

            // In find mode only item "3" is made editable.
            FormSetting.FormModeSetting.itmFindModeEnable = new string[] { "3" };

            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            base.InitializeForm(InitPar);

            Utils.InitialItemComboBox(this.SBOCompany,
                this.CurrentForm.Items.Item("19"),
                "Code", "Name", "@PELVIVIO_FF_CATY", null,
                string.Empty, null, true, true, true);
            Utils.LoadUser(this.CurrentForm, SBOCompany, "7");


            if (!string.IsNullOrEmpty(InitPar.FatherFormUID))
            {
                // FatherFormUID may hold several ';'-separated parts, and only the first is used
                // as the list form UID. For "LST1;x" the list form is "LST1", and its ParentUID
                // user data source then names the form above it.
                SAPbouiCOM.Form oListForm = (SAPbouiCOM.Form)SBOApp.Forms.Item(InitPar.FatherFormUID.Split(';')[0]);
                SAPbouiCOM.Form ParentForm = (SAPbouiCOM.Form)SBOApp.Forms.Item(oListForm.DataSources.UserDataSources.Item("ParentUID").Value);
            }
        }

        /// <summary>
        /// 根据存储过程获取作业单号
        /// </summary>
        public void GetSerialNumberByProc(SAPbouiCOM.Form oForm)
        {
            string SerNum = string.Empty;
            // The data source is the table bound to the form's BrowseBy item, so the method works
            // on whichever header table the passed form browses. All reads and writes use that
            // data source's current Offset row.
            SAPbouiCOM.DBDataSource OperaDbDS = oForm.DataSources.DBDataSources.Item(oForm.Items.Item(oForm.DataBrowser.BrowseBy).Specific.DataBind.TableName);
            Recordset oRec2 = SAPBoAddon.B1Addon.b.SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string strSql = string.Empty;
            string Type = OperaDbDS.GetValue("U_TransportType", OperaDbDS.Offset).Trim();
            string TransType = oForm.BusinessObject.Type;

            // Single quotes are doubled before the values go into the EXEC text, so a transport
            // type O'K reaches the procedure as N'O''K'.
            strSql = string.Format("EXEC PELVIVIO_AL_GetSerialNumber N'{0}',N'{1}'  ", TransType.Replace("'", "''"), Type.Replace("'", "''"));

            oRec2.DoQuery(strSql);
            if (oRec2.RecordCount > 0)
            {
                // Only the first returned row is read. SerNum must be taken before oRec2 is reused
                // for the next query.
                SerNum = oRec2.Fields.Item("SerNum").Value;
                OperaDbDS.SetValue("U_BaseSerial", OperaDbDS.Offset, SerNum);

                //更新关联字段
                oRec2.DoQuery("SELECT AUTOKEY FROM [ONNM] WHERE ObjectCode = 'PELVIVIO_FF_BusinessOpera'");
                if (oRec2.RecordCount > 0)
                {
                    OperaDbDS.SetValue("U_BaseEntry", OperaDbDS.Offset, Convert.ToString(oRec2.Fields.Item("AUTOKEY").Value));
                }
            }

        }

        private void UpdateBO()
        {
            // Both values come from row 0 only, so with several cargo lines only the first line's
            // ATA is written. An empty ATA writes an empty string, and quotes are doubled as in
            // the serial query.
            string BaseEntry = this.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OSTG").GetValue("U_BaseEntry", 0).Trim();
            string ATA = this.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_STG1").GetValue("U_ATA", 0).Trim();

            Recordset oRec = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            oRec.DoQuery("UPDATE [@PELVIVIO_FF_OBNO] SET U_ATA = '" + ATA.Replace("'", "''") + "' Where DocEntry = '" + BaseEntry.Replace("'", "''") + "'");
        }

    }
}
