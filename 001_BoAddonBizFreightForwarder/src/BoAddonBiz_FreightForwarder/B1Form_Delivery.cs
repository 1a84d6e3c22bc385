/*
 * Drives a SAP Business One delivery form that opens as a child of an operation form and fills its
 * header from a cargo line of the bill held two forms up. The overrides give the table, object
 * code and parent fields, with no sub-tables. In add mode with a father form, InitializeForm loads
 * the cargo lines into combo 1000006 and selects the first, and SelectCargo copies that line's
 * size, quantity, volume, weights, packing and type into the header. Both follow ParentUID values
 * from form to form, so those parent forms must still be open.
 */
using System;
using System.Linq;

using SAPbouiCOM;

namespace BoAddonBiz_FreightForwarder
{
    [BoAddonBiz_FreightForwarder.BusinessBase.ControlB1Form(IsNew = true, FormType = "PELVIVIO_FF_Deliver")]
    public partial class B1Form_Delivery : B1Form_BaseOperationSon
    {
        /// <summary>
        /// Both sub-table names are null, so this form declares no child tables.
        /// </summary>
        public override string ThisSubTableName
        {
            get { return null; }
        }

        public override string ThisSubTableName2
        {
            get { return null; }
        }

        public override string FatherField
        {
            get { return "U_IsDelivery"; }
        }

        public override string FatherUDS
        {
            get { return "ODLV_UID"; }
        }

        public override string ThisTableName
        {
            get { return "@PELVIVIO_FF_ODLV"; }
        }

        public override string ThisObjectCode
        {
            get { return "PELVIVIO_FF_Deliver"; }
        }

        public B1Form_Delivery()
        {
            frm_ChooseFormListEvent += B1Form_Delivery_frm_ChooseFormListEvent;
            frm_ItemEvent += B1Form_Delivery_frm_ItemEvent;
        }

        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_Deliver";
            FormSetting.FormFileName = "PELVIVIO_FF_DeliverForm.srf";
            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(SAPBoAddon.B1FormInitializePar InitPar)
        {
            //初始化Combox
            Utils.InitialItemComboBox(SBOCompany, this.CurrentForm.Items.Item("95"),
                "Code", "Name", "@PELVIVIO_FF_OPCT", "Code");
            // The cargo defaults below run after the base initialisation, and only when a father
            // form UID was passed and the form is in add mode.
            base.InitializeForm(InitPar);
            //初始化增加配贷单
            if (!string.IsNullOrEmpty(InitPar.FatherFormUID) && CurrentFormEx.Mode == BoFormMode.fm_ADD_MODE)
            {
                // U_Weight starts at "0" so it has a value even when the bill has no cargo lines
                // and SelectCargo never runs.
                CurrentForm.DataSources.DBDataSources.Item(this.ThisTableName).SetValue("U_Weight", 0, "0");
                // FatherFormUID may hold several UIDs separated by ';' and only the first is used;
                // that form's ParentUID then names the form holding the bill lines, e.g.
                // "F_12;F_9" opens F_12 and then the form whose UID F_12 stores.
                SAPbouiCOM.Form frmSourceReal = SBOApp.Forms.Item(InitPar.FatherFormUID.Split(';')[0]);
                SAPbouiCOM.Form frmSource = SBOApp.Forms.Item(frmSourceReal.DataSources.UserDataSources.Item("ParentUID").Value);
                IComboBox icbo = CurrentForm.Items.Item("1000006").Specific;
                // Each row of @PELVIVIO_FF_BNO1 becomes one combo entry, with LineId as value and
                // U_CargoEName as description, both trimmed.
                for (int i = 0; i < frmSource.DataSources.DBDataSources.Item("@PELVIVIO_FF_BNO1").Size; i++)
                {
                    icbo.ValidValues.Add(frmSource.DataSources.DBDataSources.Item("@PELVIVIO_FF_BNO1").GetValue("LineId", i).Trim(),
                        frmSource.DataSources.DBDataSources.Item("@PELVIVIO_FF_BNO1").GetValue("U_CargoEName", i).Trim());
                }
                // With no rows the combo stays empty and SelectCargo is skipped, so the cargo
                // fields keep their current values.
                if (icbo.ValidValues.Count > 0)
                {
                    icbo.Select(0, BoSearchKey.psk_Index);
                    SelectCargo();
                }
            }
        }

        #region SelectCargo

        private void SelectCargo()
        {
            CurrentForm.Freeze(true);
            ComboBox icbo_BackBaseLineCode = CurrentForm.Items.Item("1000006").Specific;
            string backBaseLineCode = icbo_BackBaseLineCode.Value.Trim();
            // U_BaseLine keeps the chosen LineId, linking the header to the bill line it was
            // copied from.
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_BaseLine", 0, backBaseLineCode);
            // This walks the same two-level chain as InitializeForm, starting from this form's
            // ParentUID. The form holding @PELVIVIO_FF_BNO1 must be two levels up, or Forms.Item
            // cannot find it.
            SAPbouiCOM.Form frmSource = SBOApp.Forms.Item(CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value);
            SAPbouiCOM.Form frmSourceReal = SBOApp.Forms.Item(frmSource.DataSources.UserDataSources.Item("ParentUID").Value);
            DBDataSource dtSon = frmSourceReal.DataSources.DBDataSources.Item("@PELVIVIO_FF_BNO1");
            // Rows are searched in order and the loop breaks at the first LineId match; if none
            // matches, only U_BaseLine changes and the other cargo fields keep their earlier
            // values.
            for (int i = 0; i < dtSon.Size; i++)
            {
                if (dtSon.GetValue("LineId", i).Trim() == backBaseLineCode)
                {
                    // Source and target field names differ (U_Quantity to U_CargoQuantity,
                    // U_Volume to U_TotalVolumn, U_BillingWeight to U_Weight), and these values
                    // are copied without trimming.
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoSize", 0, dtSon.GetValue("U_CargoSize", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoQuantity", 0, dtSon.GetValue("U_Quantity", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_TotalVolumn", 0, dtSon.GetValue("U_Volume", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_EstimateGross", 0, dtSon.GetValue("U_GrossWeight", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_Weight", 0, dtSon.GetValue("U_BillingWeight", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_PackagedForm", 0, dtSon.GetValue("U_PackForm", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoType", 0, dtSon.GetValue("U_CargoType", i));
                    break;
                }
            }
            // Redraw resumes only after all seven fields are written, so the user sees one update.
            CurrentForm.Freeze(false);
        }

        #endregion
    }
}
