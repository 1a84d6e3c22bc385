/*
 * Drives an air master order form in SAP Business One: it sets which items are locked per form
 * mode and per status value, fills the airline from a choose-from-list, and checks the airline
 * code and order number before changes go through. Item events, only in the before-action phase
 * and outside find mode, send validation of items "5" and "9" to ConfirmAirLineNum and
 * MatchOrderNum. Both report failure by setting BubbleEvent to false, which stops the event.
 * Adding via item "1" re-checks the order number and, if it passes, sets status P, as menu "1282"
 * does after its action. All writes go to the current row (Offset) of "@PELVIVIO_FF_OAOD".
 */
using System;
using System.Windows.Forms;
using SAPbouiCOM;
using SAPbobsCOM;
using System.Text.RegularExpressions;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;
using B1Assistant = SAPBoAddon.B1Assistant;
using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder
{
    [ControlB1Form(FormType = "PELVIVIO_FF_AirOrder", IsNew = true)]
    partial class B1Form_AirOrder : B1Form
    {
        #region 表单不需要变更的代码
        /// <summary>
        /// Always returns true, so saving is never blocked here; field checks run in the item event
        /// handler instead.
        /// </summary>
        protected override bool BeforeSaveCheckFormData()
        {
            return true;
        }
        protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {
        }

        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_AirOrder";
            FormSetting.FormFileName = "PELVIVIO_FF_AirOrderForm.srf";
            // Items listed here are disabled in add mode; the value of item "7" picks which
            // browse-mode list below applies.
            FormSetting.FormModeSetting.itmNewModeDisable = new string[] { "3", "7", "11", "39", "txt_1" };
            FormSetting.FormModeSetting.StatusItemUID = "7";

            BrowseModeSetting ModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            ModeSetting.Status = "P";
            ModeSetting.itmBrowseModeDisable = new string[] { "3", "5", "9", "11", "39", "txt_1" };

            ModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            ModeSetting.Status = "R";
            ModeSetting.itmBrowseModeDisable = new string[] { "3", "5", "9", "11", "17", "39", "txt_1" };

            ModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            ModeSetting.Status = "C";
            // For status C every item found in the form XML is disabled, so a closed order is
            // read-only.
            ModeSetting.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);
            FormSetting.FormModeSetting.itmFindModeEnable = new string[] { "3", "5", "7", "9", "11", "17", "39", "txt_1" };

        }






        protected override void InitializeForm(SAPBoAddon.B1FormInitializePar InitPar)
        {

        }


        public B1Form_AirOrder()
        {
            // Registers the three handlers below for choose-from-list, item and menu events on
            // this form.
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_AirOrder_frm_ChooseFormListEvent);

            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_AirOrder_frm_ItemEvent);
            this.frm_MenuEvent += new IB1FormEvents.B1MenuEventEventHandler(B1Form_AirOrder_frm_MenuEvent);
        }
        #endregion

        #region 表单的事件处理

        void B1Form_AirOrder_frm_ChooseFormListEvent(SAPBoAddon.B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            DBDataSource m_DataSource = this.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OAOD");

            // Only the after-action phase is handled, because the chosen row is known only then.
            if (pVal.Before_Action == true)
            {
                return;
            }

            if (pVal.Action_Success && pVal.ChooseFromListUID == "CFL_AirLine")
            {
                // Copies from the first selected row only (index 0): U_UseCode becomes the airline
                // code and U_AirLineName the airline name.
                m_DataSource.SetValue("U_AirlineCode", m_DataSource.Offset, pVal.SelectedObjects.GetValue("U_UseCode", 0).ToString());
                m_DataSource.SetValue("U_Airline", m_DataSource.Offset, pVal.SelectedObjects.GetValue("U_AirLineName", 0).ToString());
            }
        }

        void B1Form_AirOrder_frm_ItemEvent(SAPBoAddon.B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // 查找模式下不校验
            if (!pVal.BeforeAction || CurrentForm.Mode == BoFormMode.fm_FIND_MODE) return;
            // ItemChanged limits validation to items the user actually edited.
            if (pVal.EventType == BoEventTypes.et_VALIDATE && pVal.ItemChanged)
            {
                if (pVal.ItemUID == "5") ConfirmAirLineNum("5", ref BubbleEvent);  //航空公司代码
                if (pVal.ItemUID == "9") MatchOrderNum("9", ref BubbleEvent);      //主单号
            }
            if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1" && CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
            {
                MatchOrderNum("9", ref BubbleEvent);
                // Status is set only when the order number check left BubbleEvent true.
                if (BubbleEvent) SetNewStatus();
            }
        }

        void B1Form_AirOrder_frm_MenuEvent(SAPBoAddon.B1AddonBase.B1MenuEvent pVal, ref bool BubbleEvent)
        {
            // Runs after the menu action, so the new blank record already exists when status is
            // filled.
            if (!pVal.BeforeAction && pVal.MenuUID == "1282") SetNewStatus();
        }

        /// <summary>
        /// 新建主单：状态为未领用(P)
        /// </summary>
        private void SetNewStatus()
        {
            DBDataSource m_DataSource = this.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OAOD");
            // Fills only a blank status, so an existing status is never overwritten.
            if (m_DataSource.GetValue("U_Status", m_DataSource.Offset).Trim() == "") m_DataSource.SetValue("U_Status", m_DataSource.Offset, "P");
        }
        #endregion

        private void MatchOrderNum(string ItemUID, ref bool BubbleEvent)
        {
            string sOrderNum = B1Assistant.Item.GetValue(this.CurrentForm, ItemUID).ToString().Trim();
            // The pattern is not anchored: "123-12345678" passes because eight digits appear in a
            // row, while "123-1234567" fails.
            Regex mRule = new Regex(@"\d{8}");
            if (false == mRule.IsMatch(sOrderNum))
            {
                BubbleEvent = false;
                SBOApp.MessageBox("主单号不符合规则：123-12345678，请调整", 1, "Ok", "", "");
            }
        }
        private void ConfirmAirLineNum(string ItemUID, ref bool BubbleEvent)
        {
            /* 带出航空公司数据。
             * ⒈航空公司代码为空时不处理。
             * ⒉不含3位数字时给出消息。
             * ⒊限定查询，带出航空公司数据。
             * ⒋如果航空公司数据为空时，给出消息。
             */
            string sAirLineNum = B1Assistant.Item.GetValue(this.CurrentForm, ItemUID).ToString().Trim();
            // A blank code returns without touching BubbleEvent, so an empty field is accepted.
            if (string.IsNullOrEmpty(sAirLineNum))
            {
                return;
            }
            // Also unanchored: "AB123" passes, "AB12" fails.
            Regex mRule = new Regex(@"\d{3}");
            if (false == mRule.IsMatch(sAirLineNum))
            {
                BubbleEvent = false;
                SBOApp.MessageBox("提单代码应该是数字，请调整.", 1, "Ok", "", "");
                return;
            }

            Recordset mRec = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Single quotes are doubled so the code stays inside the SQL literal; the N prefix
            // makes it a Unicode string.
            string sSQL = string.Format("SELECT U_AirLineName FROM [@PELVIVIO_FF_OARL] WHERE U_UseCode=N'{0}'", sAirLineNum.Replace("'", "''"));
            mRec.DoQuery(sSQL);
            if (mRec.RecordCount <= 0)
            {
                BubbleEvent = false;
                SBOApp.MessageBox("提单代码不存在[航空公司]列表中，请调整.", 1, "Ok", "", "");
                return;
            }

            // If several airlines share the code, the first row returned is used.
            string sAirLineName = mRec.Fields.Item("U_AirLineName").Value;
            DBDataSource m_DataSource = this.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OAOD");
            m_DataSource.SetValue("U_Airline", m_DataSource.Offset, sAirLineName);
            return;
        }
    }
}
