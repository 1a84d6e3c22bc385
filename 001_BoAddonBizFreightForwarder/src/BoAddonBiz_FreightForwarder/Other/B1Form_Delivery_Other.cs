/*
 * Sets up the delivery step of a job. Item 95 lists only pack and number units. For a new document
 * opened from a job, combo 1000006 offers each job cargo line and the first one is copied in.
 * SelectCargo, also run by that combo's select event, writes the chosen line's id into U_BaseLine.
 * It also copies that line's size, quantity, volume, weights, packing and cargo type into the
 * delivery header.
 */
using SAPbouiCOM;
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPBoAddon;

namespace BoAddonBiz_FreightForwarder.Other
{
    /// <summary>
    /// 其他业务送货
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_OR_Deliver")]
    public partial class B1Form_Delivery_Other : B1Form_BaseOperationSon
    {
        public override string ThisSubTableName { get { return null; } }

        public override string ThisSubTableName2 { get { return null; } }

        public override string FatherField { get { return "U_IsDelivery"; } }

        public override string FatherUDS { get { return "ODLV_UID"; } }

        public override string ThisTableName { get { return "@PELVIVIO_OR_ODLV"; } }

        public override string ThisObjectCode { get { return "PELVIVIO_OR_Deliver"; } }

        public B1Form_Delivery_Other()
        {
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Delivery_frm_ChooseFormListEvent);
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Delivery_frm_ItemEvent);
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_OR_Deliver";
            FormSetting.FormFileName = "PELVIVIO_OR_DeliverForm.srf";
            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // The condition text limits the list to rows whose U_Type is Number or Pack.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("95"), "Code", "Name", "@PELVIVIO_FF_OPRI", "Code", null, "U_Type = N'Number' OR U_Type = N'Pack'", true, false, true);

            base.InitializeForm(InitPar);
            // 新单：业务单的货物明细作为货物下拉选项，带出第一行货物
            if (!string.IsNullOrEmpty(InitPar.FatherFormUID) && CurrentFormEx.Mode == BoFormMode.fm_ADD_MODE)
            {
                // The weight starts at "0" so a job without cargo lines still leaves a value. When
                // lines exist, SelectCargo overwrites it.
                CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_Weight", 0, "0");
                DBDataSource jobCargo = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_OR_BNO1");
                ComboBox cmb = CurrentForm.Items.Item("1000006").Specific;
                // Each combo value is the job line's LineId and its description the cargo name, so
                // SelectCargo can find the line again by that id.
                for (int i = 0; i < jobCargo.Size; i++)
                {
                    cmb.ValidValues.Add(jobCargo.GetValue("LineId", i).Trim(), jobCargo.GetValue("U_CargoName", i).Trim());
                }
                // With no cargo lines nothing is selected and SelectCargo is not called.
                if (cmb.ValidValues.Count > 0)
                {
                    cmb.Select(0, BoSearchKey.psk_Index);
                    SelectCargo();
                }
            }
        }

        private void SelectCargo()
        {
            // Freeze holds the screen redraw while several header fields change.
            CurrentForm.Freeze(true);
            string lineID = ((ComboBox)CurrentForm.Items.Item("1000006").Specific).Value.Trim();
            DBDataSource delivery = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);
            // The base line is set before the lookup, so it holds the chosen id even when no job
            // line matches and no other field changes.
            delivery.SetValue("U_BaseLine", 0, lineID);
            DBDataSource ds = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_OR_BNO1");
            for (int i = 0; i < ds.Size; i++)
            {
                // The first job line whose trimmed LineId equals the combo value wins.
                if (ds.GetValue("LineId", i).Trim() == lineID)
                {
                    delivery.SetValue("U_CargoSize", 0, ds.GetValue("U_CargoSize", i));
                    delivery.SetValue("U_CargoQuantity", 0, ds.GetValue("U_Quantity", i));
                    delivery.SetValue("U_TotalVolumn", 0, ds.GetValue("U_Volume", i));
                    delivery.SetValue("U_EstimateGross", 0, ds.GetValue("U_GrossWeight", i));
                    // U_Weight takes the billing weight, while the gross weight goes into
                    // U_EstimateGross.
                    delivery.SetValue("U_Weight", 0, ds.GetValue("U_BillingWeight", i));
                    delivery.SetValue("U_PackagedForm", 0, ds.GetValue("U_PackForm", i));
                    delivery.SetValue("U_CargoType", 0, ds.GetValue("U_CargoType", i));
                    break;
                }
            }
            CurrentForm.Freeze(false);
        }
    }
}
