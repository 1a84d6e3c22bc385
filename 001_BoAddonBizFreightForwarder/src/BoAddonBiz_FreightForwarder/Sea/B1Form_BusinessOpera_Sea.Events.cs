/*
 * Handles the sea job form's events. A container-type change clears the container details when the
 * type is not FCL, redraws the service tab and rebuilds the box description. It also sets the
 * service type. A box-type change in the service matrix rebuilds the description, and a box or
 * seal number edit goes to GetOrSetBoxAndSealNumber. Every branch runs only after the action and
 * only outside find mode.
 */
using SAPbouiCOM;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Sea
{
    /// <summary>
    /// 海运业务单：窗体事件
    /// </summary>
    partial class B1Form_BusinessOpera_Sea
    {
        void B1Form_BusinessOpera_Sea_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction || CurrentForm.Mode == BoFormMode.fm_FIND_MODE) return;
            if (pVal.ItemUID == "1000051" && pVal.EventType == BoEventTypes.et_COMBO_SELECT)
            {
                //整箱/拼箱/散货切换
                ContainerTypeChanged();
            }
            else if (pVal.ItemUID == "mtxService" && pVal.ColUID == "col_1" && pVal.EventType == BoEventTypes.et_COMBO_SELECT)
            {
                //箱型改变：重新生成箱量描述
                ((Matrix)CurrentForm.Items.Item("mtxService").Specific).FlushToDataSource();
                // FlushToDataSource runs first so that the description is built from the newly
                // chosen box type instead of the old data-source value.
                SetBoxDescription();
            }
            else if (pVal.ItemUID == "mtxService" && (pVal.ColUID == "col_12" || pVal.ColUID == "col_13")
                && pVal.EventType == BoEventTypes.et_VALIDATE && pVal.ItemChanged)
            {
                //箱号、封号
                GetOrSetBoxAndSealNumber();
            }
        }

        void B1Form_BusinessOpera_Sea_frm_FormDataEvent(B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            // The tab is set only after the record has loaded, so it follows the loaded container
            // type.
            if (!BusinessObjectInfo.BeforeAction && BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_LOAD)
            {
                SwitchServiceTab();
            }
        }

        /// <summary>
        /// 拼箱、散货没有集装箱明细
        /// </summary>
        private void ContainerTypeChanged()
        {
            CurrentForm.Freeze(true);
            string containerType = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_ContainerType", 0).Trim();
            // Both text and numeric codes are accepted, e.g. "2" is treated like "LCL". Any type
            // other than "FCL" or "1" clears the container lines.
            if (containerType != "FCL" && containerType != "1") ClearDBDS();
            SwitchServiceTab();
            SetBoxDescription();
            // SetBoxDescription has already written the box quantity into U_ServiceType, so LCL
            // and bulk overwrite it here while FCL keeps the box quantity.
            if (containerType == "LCL" || containerType == "2")
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_ServiceType", 0, "LCL");
            else if (containerType == "BREAKBULK" || containerType == "3")
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_ServiceType", 0, "BULK");
            // Unfreezes only after every step, so the screen redraws once.
            CurrentForm.Freeze(false);
        }

        private void SetBoxDescription()
        {
            Utils.SetBoxAndCargoQuantityDescription(SBOApp, CurrentForm.UniqueID, new Arabic2Engish().NumberToString, null);
            CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_ServiceType", 0, CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO4).GetValue("U_BoxQty", 0));
        }
    }
}
