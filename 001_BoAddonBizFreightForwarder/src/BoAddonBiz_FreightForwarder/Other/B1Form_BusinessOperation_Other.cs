/*
 * Configures the "other business" (OR) variant of the shared business operation form. Most members
 * only feed table names, field mappings and item IDs to B1Form_BusinessOperation_Base. The OR
 * header and line tables get real names, while the delivery and air-order members return a bare
 * "@" or an empty string. A mapping table links each optional sub-operation checkbox and button to
 * its sub-form object and tables. Form settings lock a fixed set of items in new mode. Every item
 * event is passed on to SBLOtherPaySelected.
 */
using SAPbobsCOM;
using SAPbouiCOM;
using System.Data.SqlClient;
using System.Windows.Forms;
using SAPBoAddon;
using BoAddonBiz_FreightForwarder.BusinessBase;
namespace BoAddonBiz_FreightForwarder.Other
{
    /// <summary>
    /// 其他业务表
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_OR_BusinessOpera")]
    partial class B1Form_BusinessOperation_Other : B1Form_BusinessOperation_Base
    {

        /// <summary>
        /// Header (OBNO) and five line tables (BNO1 to BNO5) of the operation, all under the OR
        /// prefix.
        /// </summary>
        protected override string PELVIVIO_OBNO
        {
            get
            {
                return "@PELVIVIO_OR_OBNO";
            }
        }

        protected override string PELVIVIO_BNO1
        {
            get
            {
                return "@PELVIVIO_OR_BNO1";
            }
        }

        protected override string PELVIVIO_BNO2
        {
            get
            {
                return "@PELVIVIO_OR_BNO2";
            }
        }

        protected override string PELVIVIO_BNO3
        {
            get
            {
                return "@PELVIVIO_OR_BNO3";
            }
        }

        protected override string PELVIVIO_BNO4
        {
            get
            {
                return "@PELVIVIO_OR_BNO4";
            }
        }

        protected override string PELVIVIO_BNO5
        {
            get
            {
                return "@PELVIVIO_OR_BNO5";
            }
        }

        /// <summary>
        /// The delivery-related tables here return only the "@" prefix, with no table name after
        /// it.
        /// </summary>
        protected override string PELVIVIO_ODLG
        {
            get
            {
                return "@";
            }
        }

        protected override string PELVIVIO_DLG1
        {
            get
            {
                return "@";
            }
        }

        protected override string PELVIVIO_DLG2
        {
            get
            {
                return "@";
            }
        }

        protected override string PELVIVIO_DLG3
        {
            get
            {
                return "@";
            }
        }

        protected override string PELVIVIO_DLG6
        {
            get
            {
                return "@";
            }
        }

        /// <summary>
        /// The air-order members return empty strings, as SourceObject does below.
        /// </summary>
        protected override string PELVIVIO_AirOrder
        {
            get
            {
                return "";
            }
        }

        protected override string PELVIVIO_AirOrderUsed
        {
            get
            {
                return "";
            }
        }

        protected override string PELVIVIO_OAOU
        {
            get
            {
                return "@";
            }
        }

        protected override string PELVIVIO_OAOD
        {
            get
            {
                return "@";
            }
        }

        protected override string SourceObject
        {
            get
            {
                return "";
            }
        }
        /// <summary>
        /// Business type code handed to the base class; "OR" for this form.
        /// </summary>
        protected override string BusinessType
        {
            get
            {
                return "OR";
            }
        }

        /// <summary>
        /// Each entry has the form "source:target"; every field here maps to a field of the same
        /// name.
        /// </summary>
        protected override string[] SumMapping
        {
            get
            {
                return new string[] { "U_Quantity:U_Quantity", "U_GrossWeight:U_GrossWeight", "U_BillingWeight:U_BillingWeight", "U_Volume:U_Volume", "U_CargoValue:U_CargoValue" };
            }
        }

        /// <summary>
        /// Adds an item-event handler on top of whatever the base constructor registers.
        /// </summary>
        public B1Form_BusinessOperation_Other()
            : base()
        {
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_BusinessOperation_Air_frm_ItemEvent);
        }
        private void B1Form_BusinessOperation_Air_frm_ItemEvent(SAPBoAddon.B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Every item event goes to SBLOtherPaySelected, before or after the action, and
            // BubbleEvent is left unchanged.
            SBLOtherPaySelected(pVal);
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {

            FormSetting.FormType = "PELVIVIO_OR_BusinessOpera";
            FormSetting.FormFileName = "PELVIVIO_OR_BusinessOperaForm.srf";
            //新建模式的不可编辑项目
            string[] Command1 = new string[] { "274", "275", "277", "278", "279", "276", "268", "269", "270", "271", "272", "273" };
            // The enable list is built from the form XML using these IDs. The disable list is the
            // twelve IDs themselves, so those items stay locked while the form is in new mode.
            FormSetting.FormModeSetting.itmNewModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, Command1, null);
            FormSetting.FormModeSetting.itmNewModeDisable = Command1;

            // The settings are filled in before the base call, so the base receives the completed
            // object.
            base.FormInfoSetting(FormSetting);
        }

        protected override string[] CB_LABEL_UDS_DBDS_OBJECT_TABLE_DESC { get { return new string[] { "cb_opup:btn_opup:OPUP_UID:U_IsPickup:PELVIVIO_OR_Pickup:@PELVIVIO_OR_OPUP:提货", "cb_oisu:btn_oisu:OISU_UID:U_IsInsure:PELVIVIO_OR_Insure:@PELVIVIO_OR_OISU:投保", "cb_oatc:btn_oact:OATC_UID:U_IsCustoms:PELVIVIO_OR_ApplyCustoms:@PELVIVIO_OR_OATC/@PELVIVIO_OR_ATC1:出口报关/报检", "cb_ostg:btn_ostg:OSTG_UID:U_IsWarehouse:PELVIVIO_OR_Storage:@PELVIVIO_OR_OSTG/@PELVIVIO_OR_STG1:仓储", "cb_odlv:btn_odlv:ODLV_UID:U_IsDelivery:PELVIVIO_OR_Deliver:@PELVIVIO_OR_ODLV:送货", "cb_octc:btn_octc:OCTC_UID:U_IsClearance:PELVIVIO_OR_Clearance:@PELVIVIO_OR_OCTC/@PELVIVIO_OR_CTC1:进口报关/报检", "cb_oarp:btn_oarp:OARP_UID:U_IsArrivePort:PELVIVIO_OR_ArrivePort:@PELVIVIO_OR_OARP:到港" }; } }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {

            // Base setup runs before the combo box is filled, so CurrentForm and its items are
            // ready to use.
            base.InitializeForm(InitPar);
            // This fills the "cargo_72" combo box with Code and Name values from
            // @PELVIVIO_FF_BAMD.
            Utils.InitialItemComboBox(this.SBOCompany, this.CurrentForm.Items.Item("cargo_72"), "Code", "Name", "@PELVIVIO_FF_BAMD", "Code", null, null, true, true, true);

        }
    }
}
