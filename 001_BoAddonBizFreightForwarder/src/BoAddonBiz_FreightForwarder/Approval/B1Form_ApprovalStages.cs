/*
 * Sets up and guards an approval-stage form whose lines sit in matrix mtx_0, bound to
 * @PELVIVIO_WST1 and keyed by LineId. The constructor wires the item and menu handlers,
 * FormInfoSetting declares the matrix layout, and InitializeForm fills the user and department
 * combo columns. GetDepartment copies a chosen user's OUSR department into the same row, and
 * SaveBeforeCheck validates the header's U_AppCode and stamps Code and Name. Menu "1283", before
 * its action, runs Delete, which cancels while @PELVIVIO_WTM2 still references the stage.
 */
using System;
using System.Linq;
using SAPbouiCOM;
using SAPBoAddon;
using SAPbobsCOM;
using System.Data;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Approval
{
    partial class B1Form_ApprovalStages : B1Form
    {
        public B1Form_ApprovalStages()
        {
            frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_ApprovalStages_frm_ItemEvent);
            frm_MenuEvent += new IB1FormEvents.B1MenuEventEventHandler(B1Form_ApprovalStages_frm_MenuEvent);

        }
        protected override bool BeforeSaveCheckFormData()
        {
            return true;
        }
        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            switch (frmEditMode)
            {
                case frmItemEditMode.fe_BrowseMode:
                    this.Matrix_AutoAddLine();
                    break;
                default:
                    break;
            }
        }
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            this.FormSetting.FormType = "PELVIVIO_ApprovalStages";
            this.FormSetting.FormFileName = "PELVIVIO_ApprovalStagesForm.srf";
            // Automatic numbering is off here; SaveBeforeCheck writes Code and Name from ONNM's
            // Autokey instead.
            FormSetting.AutoGetObjectNextNumber = false;
            FormSetting.MatrixSetting.MtxUID = "mtx_0";//动态matrix必填
            FormSetting.MatrixSetting.AutoAddNewLine = true;//动态matrix必填
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_1";
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "LineId";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_WST1";
            FormSetting.MatrixSetting.Add();
        }
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // col_2 holds OUDP codes, and GetDepartment relies on that to select a user's
            // department by value.
            Utils.InitialMatrixComboBox(SBOCompany, ((Matrix)(CurrentForm.Items.Item("mtx_0").Specific)), "col_1", "UserID", "U_Name", "OUSR");
            Utils.InitialMatrixComboBox(SBOCompany, ((Matrix)(CurrentForm.Items.Item("mtx_0").Specific)), "col_2", "Code", "Name", "OUDP", null, "", null, true);
        }
        private void B1Form_ApprovalStages_frm_MenuEvent(B1AddonBase.B1MenuEvent pVal, ref bool BubbleEvent)
        {
            // Acting on BeforeAction lets Delete cancel the menu action through BubbleEvent before
            // it runs.
            if (pVal.BeforeAction && pVal.MenuUID == "1283")
            {
                Delete(ref BubbleEvent);
            }
        }
        private void SaveBeforeCheck(string FormUID, ref bool BubbleEvent)
        {
            Form form = SBOApp.Forms.Item(FormUID);
            DBDataSource oHeader = form.DataSources.DBDataSources.Item("@PELVIVIO_OWST");
            Recordset oRst = (Recordset)(SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset));
            string strVal = string.Empty;

            // Only add, update and edit modes are checked; other modes return with BubbleEvent
            // untouched.
            if (!(form.Mode == BoFormMode.fm_ADD_MODE || form.Mode == BoFormMode.fm_UPDATE_MODE || form.Mode == BoFormMode.fm_EDIT_MODE))
            {
                return;
            }


            strVal = oHeader.GetValue("U_AppCode", oHeader.Offset).Trim();
            if (string.IsNullOrEmpty(strVal))
            {
                BubbleEvent = false;
                SBOApp.MessageBox("名称不能为空，请检查！");
                return;
            }

            if (form.Mode == BoFormMode.fm_ADD_MODE)
            {
                // In add mode an existing row with the same U_AppCode blocks the save; a stage
                // named O'Neil is queried as 'O''Neil', and a count of 1 rejects it.
                oRst.DoQuery("SELECT COUNT(1) FROM [@PELVIVIO_OWST] Where U_AppCode='" + strVal.Replace("'", "''") + "'");
                if (oRst.Fields.Item(0).Value > 0)
                {
                    BubbleEvent = false;
                    SBOApp.MessageBox("此名称：" + strVal + " 已存在系统中，请检查！");
                    return;
                }
            }


            //设置单号
            oRst.DoQuery(@"SELECT Autokey FROM ONNM  Where ObjectCode = 'PELVIVIO_ApprovalStages'");
            // Code and Name both take the Autokey that ONNM holds for PELVIVIO_ApprovalStages, so
            // Autokey 15 yields Code "15" and Name "15"; this also runs in update and edit mode.
            oHeader.SetValue("Code", oHeader.Offset, Convert.ToString(oRst.Fields.Item("Autokey").Value));
            oHeader.SetValue("Name", oHeader.Offset, Convert.ToString(oRst.Fields.Item("Autokey").Value));

        }
        private void GetDepartment(int row)
        {
            Matrix oMatrix = ((Matrix)(CurrentForm.Items.Item("mtx_0").Specific));
            Recordset oRst = (Recordset)(SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset));
            ComboBox oCombo = (ComboBox)oMatrix.GetCellSpecific("col_1", row);

            int userId;
            // A non-numeric value makes TryParse leave userId at 0, so the query looks up UserID
            // 0.
            int.TryParse(oCombo.Selected.Value, out userId);
            oRst.DoQuery(@"SELECT Department FROM OUSR Where UserID = " + userId);
            if (oRst.RecordCount > 0)
            {
                oCombo = (ComboBox)oMatrix.GetCellSpecific("col_2", row);
                string uids = oRst.Fields.Item("Department").Value.ToString();
                // SelectExclusive matches by value, so Department must equal one of the OUDP codes
                // loaded into col_2; if no user row is found, the cell keeps its old choice.
                oCombo.SelectExclusive(uids, BoSearchKey.psk_ByValue);

            }

        }
        private void Delete(ref bool BubbleEvent)
        {
            Recordset oRst = (Recordset)(SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset));
            // Item "4" holds the stage's U_AppCode; if any approval template line in @PELVIVIO_WTM2
            // references it, the delete is cancelled. Quotes are doubled so a name containing '
            // stays inside the SQL literal.
            oRst.DoQuery("select COUNT(U_WstCode) from [@PELVIVIO_WTM2] Where U_WstCode = '" + SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "4").ToString().Replace("'", "''") + "'");

            // Any count above zero, such as two template lines using the stage, cancels the
            // delete; 0 lets it go ahead.
            if (oRst.Fields.Item(0).Value > 0)
            {
                SBOApp.MessageBox("此审批阶段已被使用，不能直接删除。");
                BubbleEvent = false;
            }

        }
    }
}
