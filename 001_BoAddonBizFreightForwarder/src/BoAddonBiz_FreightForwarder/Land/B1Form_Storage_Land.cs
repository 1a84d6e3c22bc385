/*
 * Runs the storage sub-form of a land freight operation. It is a child of an operation form, and
 * its properties give the base class the storage header table, the cargo line table
 * @PELVIVIO_LN_STG1 and the parent link fields. The constructor hooks the event handlers. The
 * choose-from-list handler limits partner picks to suppliers and writes the chosen partner into
 * the current cargo row. Initialization fills two items, then looks up the parent and grandparent
 * forms through FatherFormUID and the parent's ParentUID user data source.
 */
using System;
using SAPbobsCOM;
using SAPbouiCOM;
using System.Data.SqlClient;
using System.Data;
using System.Windows.Forms;
using B1AddonBase = SAPBoAddon.B1AddonBase;
using SAPBoAddon;
using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder.Land
{   
    /// <summary>
    /// 仓储作业
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_LN_Storage")]
    public partial class B1Form_Storage_Land : B1Form_BaseOperationSon
    {

        /// <summary>
        /// Together with FatherUDS, names the flag field and the user data source on the parent
        /// operation form that tie that form to this storage form.
        /// </summary>
        public override string FatherField
        {
            get
            {
                return "U_IsWarehouse";
            }
        }

        public override string FatherUDS
        {
            get
            {
                return "OSTG_UID";
            }
        }

        /// <summary>
        /// Header table and object code of the storage document; its rows live in the child table
        /// named by ThisSubTableName.
        /// </summary>
        public override string ThisTableName 
        {
            get
            {
                return "@PELVIVIO_LN_OSTG";
            }
        }

        public override string ThisObjectCode
        {
            get
            {
                return "PELVIVIO_LN_Storage";
            }
        }

        public override string ThisSubTableName
        {
            get
            {
                return "@PELVIVIO_LN_STG1";
            }
        }

        /// <summary>
        /// Returns null because the form has only the one child table.
        /// </summary>
        public override string ThisSubTableName2
        {
            get
            {
                return null;
            }
        }

        int CargoCurrentOffset = 0;

        /// <summary>
        /// Wires the item, choose-from-list and form-data handlers when the object is built, so
        /// they are in place before form events arrive.
        /// </summary>
        public B1Form_Storage_Land()
        {
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Storage_frm_ItemEvent);
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Storage_frm_ChooseFormListEvent);
            this.frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_Storage_frm_FormDataEvent);
        }

        private void B1Form_Storage_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {

            SAPbouiCOM.ChooseFromList oCFL;
            SAPbouiCOM.Conditions oCons;
            SAPbouiCOM.Condition oCon;
            DBDataSource oDBDataSource;
            // Before the list opens, CFL_Card is narrowed to partners with CardType S; after a
            // successful pick, the choice is copied into the cargo row.
            if (pVal.Before_Action == true)
            {
                oCFL = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID);
                switch (pVal.ChooseFromListUID)
                {
                    case "CFL_Card":
                        oCons = new SAPbouiCOM.Conditions();
                        oCon = oCons.Add();
                        oCon.Alias = "CardType";
                        oCon.CondVal = "S";
                        oCon.Operation = BoConditionOperation.co_EQUAL;
                        oCFL.SetConditions(oCons);
                        break;
                }

            }
            else if (pVal.Action_Success == true)
            {
                switch (pVal.ChooseFromListUID)
                {
                    case "CFL_Card":
                        oDBDataSource = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_STG1");
                        // Writes at the data source's current Offset, so the target row must
                        // already be positioned; only the first selected object (index 0) is read.
                        oDBDataSource.SetValue("U_DelCode", oDBDataSource.Offset, pVal.SelectedObjects.GetValue("CardCode", 0).ToString());
                        // Falls back to CardFName when CardName is empty, so a partner with a
                        // blank name but a foreign name gets that foreign name.
                        oDBDataSource.SetValue("U_delName", oDBDataSource.Offset, (!string.IsNullOrEmpty(pVal.SelectedObjects.GetValue("CardName", 0).ToString())) ? pVal.SelectedObjects.GetValue("CardName", 0).ToString() : pVal.SelectedObjects.GetValue("CardFName", 0).ToString());
                        break;
                }

            }
        }
        /// <summary>
        /// On each edit-mode change, passes the STG1 table and the CargoLine and CargoTal items to
        /// Utils.ShowDBDSNum.
        /// </summary>
        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            Utils.ShowDBDSNum(CurrentForm, "@PELVIVIO_LN_STG1", 0, "CargoLine", "CargoTal");
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {

            FormSetting.FormType = "PELVIVIO_LN_Storage";
            FormSetting.FormFileName = "PELVIVIO_LN_StorageForm.srf";
            FormSetting.AutoGetObjectNextNumber = false;
            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {

            // Base initialization runs first, so the form's items exist before the combo box and
            // the user field are filled.
            base.InitializeForm(InitPar);
            // Item 19 gets Code/Name pairs from @PELVIVIO_FF_CATY, and item 7 is filled by
            // LoadUser.
            Utils.InitialItemComboBox(this.SBOCompany, this.CurrentForm.Items.Item("19"), "Code", "Name", "@PELVIVIO_FF_CATY", null, "", null, true, true, true);
            Utils.LoadUser(CurrentForm, SBOCompany, "7");
            // FatherFormUID can hold several IDs separated by ';'. The first is taken as the
            // direct parent, and that form's ParentUID user data source names the form above it.
            if (!string.IsNullOrEmpty(InitPar.FatherFormUID))
            {
                SAPbouiCOM.Form fatherform = this.SBOApp.Forms.Item(InitPar.FatherFormUID.Split(';')[0]);
                SAPbouiCOM.Form fatherform2= this.SBOApp.Forms.Item(fatherform.DataSources.UserDataSources.Item("ParentUID").Value);
            }
        }


    }
}
