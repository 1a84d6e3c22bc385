/*
 * Holds the shared form logic for a document whose header row has a Status of "O" or "C" and a
 * Canceled flag, with the header and line table names supplied by a subclass. The mode settings
 * tie editability to that status: an open document stays editable in browse mode and a closed one
 * is locked. Three entries, Modify, ModifyOrder and Close, are added under menu "1280" by
 * AddRightClickMenus and removed again after any menu event completes. Before the action runs,
 * ModifyOrder reopens the current header row and Close closes it. Each one rewrites the row's
 * Status, forces update mode and clicks item "1".
 */
using System;
using SAPbobsCOM;
using SAPbouiCOM;
using SAPBoAddon;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Cost.OpenInvoice
{
    /// <summary>
    /// 代收付账款期初开帐
    /// </summary>
    abstract partial class B1Form_OpenInvoice : B1Form
    {
        private bool Flag;

        #region 抽象属性
        /// <summary>
        /// 主表名称
        /// </summary>
        protected abstract String MasterTable { get; }

        /// <summary>
        /// 子表名称
        /// </summary>
        protected abstract String SubTable { get; }
        #endregion

        #region const const
        private string DocEntry = string.Empty;
        #endregion

        #region BeforeSaveCheckFormData Function(保存前檢查表單資料方法)
        /// <summary>
        /// BeforeSaveCheckFormData Function(保存前檢查表單資料方法)
        /// </summary>
        /// <returns></returns>
        protected override bool BeforeSaveCheckFormData()
        {
            // Always passes the pre-save check, so a subclass that needs validation has to
            // override it.
            return true;
        }
        #endregion

        #region FormEditModeChange method(启用表单使用者数据源)
        /// <summary>
        /// FormEditModeChange method(启用表单使用者数据源)
        /// </summary>
        /// <param name="frmEditMode"></param>
        protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {
        }
        #endregion

        #region FormInfoSetting method
        /// <summary>
        /// FormInfoSetting method
        /// </summary>
        /// <param name="FormSetting"></param>
        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            // Names item "7" as the status item, whose value is matched against the Status of the
            // browse-mode entries below.
            FormSetting.FormModeSetting.StatusItemUID = "7";

            // For status "O", item "3" is locked while the items that Utils.GetFormItems returns
            // from the form XML stay editable.
            var browseModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            browseModeSetting.Status = "O";
            browseModeSetting.itmBrowseModeDisable = new string[] { "3" };
            browseModeSetting.itmBrowseModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true);

            // For status "C", that same item list is locked, so a closed document is read-only
            // until ModifyOrder sets it back to "O".
            browseModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            browseModeSetting.Status = "C";
            browseModeSetting.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true);

            // Item "3" is unlocked only in find mode, so it can be searched on but stays locked on
            // an open document in browse mode.
            FormSetting.FormModeSetting.itmFindModeEnable = new string[] { "3" };
        }
        #endregion

        #region Construct function(构造函数)
        /// <summary>
        /// Construct function(构造函数)
        /// </summary>
        public B1Form_OpenInvoice()
        {
            // The handlers are attached once per form instance, when the form object is
            // constructed.
            frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_OpenInvoice_frm_ItemEvent);

            frm_RightClickEvent += new IB1FormEvents.B1RightClickEventEventHandler(B1Form_OpenInvoice_frm_RightClickEvent);
            frm_MenuEvent += new IB1FormEvents.B1MenuEventEventHandler(B1Form_OpenInvoice_frm_MenuEvent);
        }
        #endregion

        #region B1Form_OpenInvoice_frm_MenuEvent
        /// <summary>
        /// B1Form_OpenInvoice_frm_MenuEvent
        /// </summary>
        /// <param name="pVal"></param>
        /// <param name="BubbleEvent"></param>
        private void B1Form_OpenInvoice_frm_MenuEvent(B1AddonBase.B1MenuEvent pVal, ref bool BubbleEvent)
        {
            // Actions run only on the before-action pass. Each test is independent, and a MenuUID
            // that matches none of them does nothing.
            if (pVal.BeforeAction)
            {
                if (pVal.MenuUID == "Modify")
                {
                    Modify();
                }

                if (pVal.MenuUID == "ModifyOrder")
                {
                    ModifyOrder();
                }

                if (pVal.MenuUID == "Close")
                {
                    Close();
                }
            }
            else
            {
                // On the after-action pass of any menu event on this form, all three custom
                // entries are removed, so they must be added again before their next use.
                RemoveRightClickMenus();
            }
        }
        #endregion

        #region AddRightClickMenus
        /// <summary>
        /// AddRightClickMenus
        /// </summary>
        private void AddRightClickMenus()
        {
            Form CurrentForm = this.CurrentForm;
            // System forms get no custom entries.
            if (CurrentForm.IsSystem == true)
            {
                return;
            }

            MenuItem _newMenu = null;
            Menus oMenus = null;
            MenuCreationParams oCreationPackage = null;

            String strSQL = string.Empty;

            try
            {
                // A fresh MenuCreationParams object is created for each of the three entries.
                oCreationPackage =
                   (MenuCreationParams)SBOApp.CreateObject(
                BoCreatableObjectType.cot_MenuCreationParams);
                oCreationPackage.Type = BoMenuType.mt_STRING;
                oCreationPackage.UniqueID = "Modify";
                oCreationPackage.String = "修改行";
                oCreationPackage.Enabled = true;
                // Each entry goes under the submenus of menu "1280". The Exists check keeps a
                // repeated call from adding a duplicate.
                _newMenu = SBOApp.Menus.Item("1280");
                oMenus = _newMenu.SubMenus;
                if (!oMenus.Exists("Modify"))
                {
                    oMenus.AddEx(oCreationPackage);
                }

                oCreationPackage =
                    (MenuCreationParams)SBOApp.CreateObject(
                    BoCreatableObjectType.cot_MenuCreationParams);
                oCreationPackage.Type = BoMenuType.mt_STRING;
                oCreationPackage.UniqueID = "ModifyOrder";
                oCreationPackage.String = "修改单据";
                oCreationPackage.Enabled = true;
                _newMenu = SBOApp.Menus.Item("1280");
                oMenus = _newMenu.SubMenus;
                if (!oMenus.Exists("ModifyOrder"))
                {
                    oMenus.AddEx(oCreationPackage);
                }

                oCreationPackage =
                    (MenuCreationParams)SBOApp.CreateObject(
                    BoCreatableObjectType.cot_MenuCreationParams);
                oCreationPackage.Type = BoMenuType.mt_STRING;
                oCreationPackage.UniqueID = "Close";
                oCreationPackage.String = "结算";
                oCreationPackage.Enabled = true;
                _newMenu = SBOApp.Menus.Item("1280");
                oMenus = _newMenu.SubMenus;
                if (!oMenus.Exists("Close"))
                {
                    oMenus.AddEx(oCreationPackage);
                }
            }
            catch (Exception excp)
            {
                throw excp;
            }
        }
        #endregion

        #region RemoveRightClickMenus
        /// <summary>
        /// RemoveRightClickMenus
        /// </summary>
        private void RemoveRightClickMenus()
        {
            try
            {
                // Removal is by unique ID across the whole menu collection. Each Exists check lets
                // this run safely when an entry is already gone.
                if (SBOApp.Menus.Exists("Modify"))
                {
                    SBOApp.Menus.RemoveEx("Modify");
                }
                if (SBOApp.Menus.Exists("ModifyOrder"))
                {
                    SBOApp.Menus.RemoveEx("ModifyOrder");
                }
                if (SBOApp.Menus.Exists("Close"))
                {
                    SBOApp.Menus.RemoveEx("Close");
                }
            }
            catch (Exception excp)
            {
                throw excp;
            }
        }
        #endregion

        #region ModifyOrder
        /// <summary>
        /// ModifyOrder
        /// </summary>
        private void ModifyOrder()
        {
            // Works on the header row at the data source's current Offset.
            DBDataSource DSMaster = CurrentForm.DataSources.DBDataSources.Item(MasterTable);
            // Only a closed ("C") and not-canceled ("N") document can be reopened. For example,
            // Status "O" or Canceled "Y" takes the message branch instead.
            if (DSMaster.GetValue("Status", DSMaster.Offset).Trim() == "C" && DSMaster.GetValue("Canceled", DSMaster.Offset).Trim() == "N")
            {
                DSMaster.SetValue("Status", DSMaster.Offset, "O");
                // Forces update mode before item "1" is clicked, so the click always happens in
                // update mode whatever mode the form was in.
                if (CurrentForm.Mode != BoFormMode.fm_UPDATE_MODE)
                {
                    CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
                }
                CurrentForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular);
            }
            else
            {
                // Any other Status and Canceled combination only shows a message and leaves the
                // row unchanged.
                SBOApp.MessageBox("此单据不能进行此操作", 1, "Ok", "", "");
            }
        }
        #endregion

        #region Close
        /// <summary>
        /// Close
        /// </summary>
        private void Close()
        {
            DBDataSource DSMaster = CurrentForm.DataSources.DBDataSources.Item(MasterTable);
            // This is the reverse of ModifyOrder: only an open, non-canceled document can be
            // closed.
            if (DSMaster.GetValue("Status", DSMaster.Offset).Trim() == "O" && DSMaster.GetValue("Canceled", DSMaster.Offset).Trim() == "N")
            {
                // MessageBox returns the 1-based index of the button pressed, so 1 means "是".
                // Answering "否" leaves the status and the form mode as they were.
                if (SBOApp.MessageBox("是否要关闭此单据？", 2, "是", "否", "") != 1) return;
                // Status is changed only after the user confirms. The click on item "1" then
                // follows in update mode, as in ModifyOrder.
                DSMaster.SetValue("Status", DSMaster.Offset, "C");
                if (CurrentForm.Mode != BoFormMode.fm_UPDATE_MODE)
                {
                    CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
                }

                CurrentForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular);
            }
            else
            {
                SBOApp.MessageBox("此单据不能进行此操作", 1, "Ok", "", "");
            }
        }
        #endregion

    }
}
