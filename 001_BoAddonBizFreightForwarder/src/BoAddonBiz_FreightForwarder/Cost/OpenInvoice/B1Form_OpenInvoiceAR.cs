/*
 * Binds the shared opening-balance form logic to one pair of header and line tables and to its own
 * form type and screen file.
 */
using System;
using SAPbobsCOM;
using SAPbouiCOM;
using SAPBoAddon;

namespace BoAddonBiz_FreightForwarder.Cost.OpenInvoice
{
    /// <summary>
    /// 代收付账款期初开帐 - 应收账款
    /// </summary>
    class B1Form_OpenInvoiceAR : B1Form_OpenInvoice
    {
        #region 抽象属性
        /// <summary>
        /// 主表名称
        /// </summary>
        protected override String MasterTable { get { return "@PELVIVIO_OOIR"; } }

        /// <summary>
        /// 子表名称
        /// </summary>
        protected override String SubTable { get { return "@PELVIVIO_OIR1"; } }
        #endregion

        #region FormInfoSetting method
        /// <summary>
        /// FormInfoSetting method
        /// </summary>
        /// <param name="FormSetting"></param>
        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            // The form type and file name are set before the base call, which then adds the
            // status-based mode settings to the same FormSetting.
            FormSetting.FormType = "PELVIVIO_OpenInvoiceAR";
            FormSetting.FormFileName = "PELVIVIO_OpenInvoiceARForm.srf";
            base.FormInfoSetting(FormSetting);
        }
        #endregion

        #region Construct function(构造函数)
        /// <summary>
        /// Construct function(构造函数)
        /// </summary>
        public B1Form_OpenInvoiceAR()
        {
        }        
        #endregion

    }
}
