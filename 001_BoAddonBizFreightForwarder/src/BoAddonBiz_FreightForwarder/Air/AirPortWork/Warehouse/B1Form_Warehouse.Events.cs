/*
 * Closes the warehouse-out form after its OK button "1" has been pressed; the close happens in the
 * after-action event, once the press itself has run.
 */
using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Air.AirPortWork.Warehouse
{
    /// <summary>
    /// 出库(北京仓储)：窗体事件
    /// </summary>
    partial class B1Form_Warehouse_Out
    {
        void B1Form_Warehouse_Out_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            //确定：出库单不保存数据，关闭窗体
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1")
            {
                CurrentForm.Close();
            }
        }
    }
}
