/*
 * Binds this form class to its form type and supplies the base class with its header and line
 * table names, object code and parent-link names. The constructor attaches the choose-from-list
 * and item event handlers defined in the partial event file.
 */
using SAPbobsCOM;
using SAPbouiCOM;
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPbouiCOM;
using SAPBoAddon;
namespace BoAddonBiz_FreightForwarder.Sea
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_SE_Clearance")]
    public partial class B1Form_CustomsClearance_Sea : B1Form_BaseOperationSon
    {
        #region 设置窗体相关的数据

        /// <summary>
        /// Name of the parent document's field that the base class uses for this clearance link.
        /// </summary>
        public override string FatherField
        {
            get
            {
                return "U_IsClearance";
            }
        }

        public override string FatherUDS
        {
            get
            {
                return "OCTC_UID";
            }
        }

        public override string ThisTableName
        {
            get
            {
                return "@PELVIVIO_SE_OCTC";
            }
        }

        public override string ThisSubTableName
        {
            get
            {
                return "@PELVIVIO_SE_CTC1";
            }
        }

        /// <summary>
        /// Null because this document has only one line table.
        /// </summary>
        public override string ThisSubTableName2
        {
            get
            {
                return null;
            }
        }



        public override string ThisObjectCode
        {
            get
            {
                return "PELVIVIO_SE_Clearance";
            }
        }

        #endregion 设置窗体相关的数据

        /// <summary>
        /// Handlers are attached here, so events reach the methods in the event file once the form
        /// is created.
        /// </summary>
        public B1Form_CustomsClearance_Sea()
        {
            frm_ChooseFormListEvent += B1Form_CustomsClearance_frm_ChooseFormListEvent;
            frm_ItemEvent += B1Form_CustomsClearance_frm_ItemEvent;
        }
    }
}
