using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Sea
{
    public partial class B1Form_Packing
    {
        /// <summary>
        /// Before the packing is saved, its box and seal numbers go to the operation sheet's remarks
        /// (Utils.SetBoxAndSealNumber reads them from the open packing forms of the sheet's list).
        /// </summary>
        void B1Form_Packing_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (!pVal.BeforeAction || !BubbleEvent || pVal.EventType != BoEventTypes.et_ITEM_PRESSED || pVal.ItemUID != "1") return;
            if (CurrentForm.Mode != BoFormMode.fm_ADD_MODE && CurrentForm.Mode != BoFormMode.fm_UPDATE_MODE) return;
            (CurrentForm.Items.Item("mtx_0").Specific as Matrix).FlushToDataSource();
            Utils.SetBoxAndSealNumber(SBOApp, BNOForm.UniqueID);
        }

        /// <summary>
        /// As on the other steps of the job: the partner lists offer suppliers only.
        /// </summary>
        void B1Form_Packing_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            Utils.PartnerTypeOnly(CurrentForm, pVal, "S");
        }
    }
}
