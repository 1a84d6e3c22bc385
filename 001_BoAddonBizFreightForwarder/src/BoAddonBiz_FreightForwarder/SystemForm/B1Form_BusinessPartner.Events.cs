using SAPbouiCOM;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.SystemForm
{
    partial class B1Form_BusinessPartner
    {
        /// <summary>
        /// Choosing an address line shows its extended address; typing into the extended address
        /// keeps it for that line; changing the folder shows or hides the extended address.
        /// </summary>
        void B1Form_BusinessPartner_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction) return;
            switch (pVal.EventType)
            {
                case BoEventTypes.et_CLICK:
                    if (pVal.ItemUID == "69" && pVal.Row > 0) GetAddressInfo(pVal.Row);
                    break;
                case BoEventTypes.et_VALIDATE:
                    if (pVal.ItemUID == "Address" && pVal.ItemChanged) SetAddressInfo();
                    break;
                case BoEventTypes.et_ITEM_PRESSED:
                    if (CurrentForm.Items.Item(pVal.ItemUID).Type == BoFormItemTypes.it_FOLDER)
                        InvoiceInfoControls(CurrentForm, CurrentForm.Items.Item("Address"));
                    break;
            }
        }

        /// <summary>
        /// The kept extended addresses are written to the partner's address lines when it is saved:
        /// before an update (the form is rebuilt after it) and after an add (the lines exist then).
        /// </summary>
        void B1Form_BusinessPartner_frm_FormDataEvent(B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            if (AddressList.Count == 0) return;
            if ((BusinessObjectInfo.BeforeAction && BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_UPDATE)
                || (!BusinessObjectInfo.BeforeAction && BusinessObjectInfo.ActionSuccess && BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_ADD))
            {
                UpdateAddressInfo();
            }
        }
    }
}
