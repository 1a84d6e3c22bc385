using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Sea
{
    partial class B1Form_Container
    {
        /// <summary>
        /// Button "1" checks the owner code and the registration code and shows the container number
        /// with its check digit; nothing is saved (BeforeSaveCheckFormData).
        /// </summary>
        void B1Form_Container_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (!pVal.BeforeAction || pVal.EventType != BoEventTypes.et_ITEM_PRESSED || pVal.ItemUID != "1") return;
            string ownerCode = ValidateOwnerCode();
            if (ownerCode == null) return;
            string registrationCode = ValidateRegistrationCode();
            if (registrationCode == null) return;
            //箱号 = 箱主代码 + 箱体注册码 + 校验码
            SBOApp.StatusBar.SetText(string.Format("箱号：{0}{1}{2}", ownerCode.ToUpper(), registrationCode, Utils.GetCheckDigit(ownerCode, registrationCode)), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success);
        }
    }
}
