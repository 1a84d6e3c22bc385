/*
 * Container form that opens in add mode and whose pre-save check always returns false. It checks
 * the owner code typed into item 4 and the registration code typed into item 5, and each check
 * returns null after a status-bar warning when the text is invalid.
 */
using SAPbouiCOM;
using System;
using System.Windows.Forms;
using System.Text.RegularExpressions;
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPbobsCOM;
using SAPBoAddon;
namespace BoAddonBiz_FreightForwarder.Sea
{
    public partial class B1Form_Container:B1Form
    {
        public B1Form_Container()
        {

            this.frm_ItemEvent+=B1Form_Container_frm_ItemEvent;
            
        }
        protected override bool BeforeSaveCheckFormData()
        {
            return false;
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_SE_Container";
            FormSetting.FormFileName = "PELVIVIO_SE_ContainerForm.srf";
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // Every instance starts in add mode, ready for a new record.
            CurrentForm.Mode = BoFormMode.fm_ADD_MODE;
        }
        #region 数据验证
        /// <summary>
        /// 箱主代码验证
        /// </summary>
        /// <returns></returns>
        private string ValidateOwnerCode()
        {
            // Item 4's text is trimmed and must be exactly four ASCII letters, so "ABCD" passes
            // and "ABC1" or "ABCDE" fail. A failure shows a short warning and returns null, so
            // callers must test for null.
            string _OwnerCode = CurrentForm.Items.Item("4").Specific.Value.ToString().Trim();
            if (Regex.IsMatch(_OwnerCode, "^[a-zA-Z]{4}$"))
            {
                return _OwnerCode;
            }
            else
            {
                SBOApp.StatusBar.SetText("箱主代码（Owner Code）验证失败，请输入四位英文", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning);
                return null;
            }
        }
        private string ValidateRegistrationCode()
        {
            // After trimming, item 5 must be exactly six digits, so "123456" passes and "12345"
            // fails. In .NET, \d also matches decimal digits from non-Latin scripts.
            string _Code = CurrentForm.Items.Item("5").Specific.Value.ToString().Trim();
            if (Regex.IsMatch(_Code, "^[\\d]{6}$"))
            {
                return _Code;
            }
            else
            {
                SBOApp.StatusBar.SetText("箱体注册码（Registration Code）验证失败，请输入六位数字", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning);
                return null;
            }
        }
        #endregion
    }
}
