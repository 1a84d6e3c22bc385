/*
 * Runs the storage step of an other-business job, with a header in "@PELVIVIO_OR_OSTG" and cargo
 * lines in "@PELVIVIO_OR_STG1". The form shows one cargo line at a time, and CargoCurrentOffset
 * records which one. The Previous/Next item handler moves that offset and the data-load handler
 * resets it to 0. Choosing a supplier writes the supplier into whichever cargo line is shown.
 */
using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;
using SAPBoAddon;
using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder.Other
{
    /// <summary>
    /// 其他业务仓储
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_OR_Storage")]
    public partial class B1Form_Storage_Other : B1Form_BaseOperationSon
    {
        public override string FatherField { get { return "U_IsWarehouse"; } }

        public override string FatherUDS { get { return "OSTG_UID"; } }

        public override string ThisTableName { get { return "@PELVIVIO_OR_OSTG"; } }

        public override string ThisObjectCode { get { return "PELVIVIO_OR_Storage"; } }

        public override string ThisSubTableName { get { return "@PELVIVIO_OR_STG1"; } }

        public override string ThisSubTableName2 { get { return null; } }

        /// <summary>
        /// Zero-based index of the cargo line on screen; it is shared by the item and data-load
        /// handlers.
        /// </summary>
        int CargoCurrentOffset = 0;

        public B1Form_Storage_Other()
        {
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Storage_frm_ItemEvent);
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Storage_frm_ChooseFormListEvent);
            this.frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_Storage_frm_FormDataEvent);
        }

        /// <summary>
        /// 货物行的交货人只列供应商；选中后代码和名称写入当前货物行
        /// </summary>
        private void B1Form_Storage_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // Runs before the action check, so the supplier-only restriction applies to every list
            // event, not just the chosen result.
            Utils.PartnerTypeOnly(CurrentForm, pVal, "S");
            if (pVal.Before_Action || !pVal.Action_Success || pVal.ChooseFromListUID != "CFL_Card") return;
            DBDataSource oDBDataSource = CurrentForm.DataSources.DBDataSources.Item(ThisSubTableName);
            // Writes at the line source's current Offset, so the delivery party goes onto the line
            // that is shown.
            oDBDataSource.SetValue("U_DelCode", oDBDataSource.Offset, pVal.SelectedObjects.GetValue("CardCode", 0).ToString());
            // Falls back to the foreign name when CardName is empty, e.g. CardName "" and
            // CardFName "ABC" stores "ABC".
            oDBDataSource.SetValue("U_delName", oDBDataSource.Offset, (!string.IsNullOrEmpty(pVal.SelectedObjects.GetValue("CardName", 0).ToString())) ? pVal.SelectedObjects.GetValue("CardName", 0).ToString() : pVal.SelectedObjects.GetValue("CardFName", 0).ToString());
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            Utils.ShowDBDSNum(CurrentForm, ThisSubTableName, 0, "CargoLine", "CargoTal");
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_OR_Storage";
            FormSetting.FormFileName = "PELVIVIO_OR_StorageForm.srf";
            // Turns off automatic next-number fetching for this object.
            FormSetting.AutoGetObjectNextNumber = false;
            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            base.InitializeForm(InitPar);
            // Fills combo "19" from "@PELVIVIO_FF_CATY", and LoadUser fills item "7"; both run
            // after the base initialisation.
            Utils.InitialItemComboBox(this.SBOCompany, this.CurrentForm.Items.Item("19"), "Code", "Name", "@PELVIVIO_FF_CATY", null, "", null, true, true, true);
            Utils.LoadUser(CurrentForm, SBOCompany, "7");
        }
    }
}
