/*
 * Pickup child form of a land booking, bound to @PELVIVIO_LN_OPUP and linked to its parent through
 * U_IsPickup and OPUP_UID. On initialization it fills a combo from @PELVIVIO_FF_OPCT, runs the
 * base setup and zeroes U_Weight. It then finds the booking form through the parent chain and
 * lists the booking's cargo lines in combo "1000007". The first line is selected, and SelectCargo
 * copies that line's size, quantity, volume, weights, packing and type into row 0. SelectCargo
 * also records the chosen line's LineId in U_BaseLine.
 */
using System;
using System.Linq;

using SAPbobsCOM;
using SAPbouiCOM;

using SAPBoAddon;

using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder.Land
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_LN_Pickup")]
    public partial class B1Form_Pickup_Land : B1Form_BaseOperationSon
    {
        public override string ThisSubTableName { get { return null; } }

        public override string ThisSubTableName2 { get { return null; } }

        public override string FatherField { get { return "U_IsPickup"; } }

        public override string FatherUDS { get { return "OPUP_UID"; } }

        public override string ThisTableName { get { return "@PELVIVIO_LN_OPUP"; } }

        public override string ThisObjectCode { get { return "PELVIVIO_LN_Pickup"; } }

        /// <summary>
        /// B1Form
        /// </summary>
        public B1Form_Pickup_Land()
        {
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Pickup_frm_ChooseFormListEvent);
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Pickup_frm_ItemEvent);
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {       
            FormSetting.FormType = "PELVIVIO_LN_Pickup";
            FormSetting.FormFileName = "PELVIVIO_LN_PickupForm.srf";
            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // Item "95" is filled before base.InitializeForm, with Code as the value and Name as
            // the description from @PELVIVIO_FF_OPCT.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("95"), "Code", "Name", "@PELVIVIO_FF_OPCT", "Code", null, null, true, true, true);
            base.InitializeForm(InitPar);

            // U_Weight starts at "0" and is overwritten with the booking line's billing weight
            // when SelectCargo finds a matching line.
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_Weight", 0, "0");

            // Only the first ';'-separated UID is the parent form, and its ParentUID user data
            // source names the booking form two levels up.
            Form _thisForm = SBOApp.Forms.Item(InitPar.FatherFormUID.Split(';')[0]);
            Form _bookingForm = SBOApp.Forms.Item(_thisForm.DataSources.UserDataSources.Item("ParentUID").Value);
            if (!string.IsNullOrEmpty(InitPar.FatherFormUID) && CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
            {
                DBDataSource BookingDBDataSource = _bookingForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_OBNO");
                DBDataSource XXXDBDataSource = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);
            }

            #region 将货物明细中的货物名称打入货物componbox中

            ComboBox _cargeNameInPickup = (ComboBox)CurrentForm.Items.Item("1000007").Specific;
            DBDataSource _cargo1DataInBook = _bookingForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_BNO1");
            for (int n = 0; n < _cargo1DataInBook.Size; n++)
            {
                // Each entry's value is the booking line's LineId and its description is the cargo
                // name up to the first carriage return. For example, "Steel pipes\rgrade B" shows
                // as "Steel pipes".
                _cargeNameInPickup.ValidValues.Add(_cargo1DataInBook.GetValue("LineId", n).Trim(), System.Text.RegularExpressions.Regex.Split(_cargo1DataInBook.GetValue("U_CargoName", n).Trim(), "\r")[0]);
            }
            // When the booking has no cargo lines the combo stays empty, nothing is selected, and
            // the fields keep their defaults.
            if (_cargeNameInPickup.ValidValues.Count > 0)
            {
                // The first entry is chosen by index 0 so its details are copied at once, without
                // waiting for a user selection.
                _cargeNameInPickup.Select(0, BoSearchKey.psk_Index);
                SelectCargo();
            }
            #endregion
        }

        /// <summary>
        /// 选择货物时,带出订舱中对应的信息
        /// </summary>
        private void SelectCargo()
        {
            ComboBox _cargeNameInPickup = (ComboBox)CurrentForm.Items.Item("1000007").Specific;
            // The selected value is a booking cargo LineId, which is stored in U_BaseLine before
            // the lookup.
            string _cargeNameInPickupVal = _cargeNameInPickup.Value.Trim();
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_BaseLine", 0, _cargeNameInPickupVal);
            // The booking form is found again through this form's own ParentUID and then that
            // parent's ParentUID.
            Form _thatForm = SBOApp.Forms.Item(CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value);
            Form _bookingForm = SBOApp.Forms.Item(_thatForm.DataSources.UserDataSources.Item("ParentUID").Value);
            DBDataSource _bookingCargo = _bookingForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_BNO1");
            // The first line whose LineId matches is copied and the method returns. If no line
            // matches, only U_BaseLine changes.
            for (int i = 0; i < _bookingCargo.Size; i++)
            {
                if (_bookingCargo.GetValue("LineId", i).Trim() == _cargeNameInPickupVal)
                {
                    // Field names differ between the tables: U_Quantity→U_CargoQuantity,
                    // U_Volume→U_TotalVolumn, U_GrossWeight→U_EstimateGross,
                    // U_BillingWeight→U_Weight, U_PackForm→U_PackagedForm.
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoSize", 0, _bookingCargo.GetValue("U_CargoSize", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoQuantity", 0, _bookingCargo.GetValue("U_Quantity", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_TotalVolumn", 0, _bookingCargo.GetValue("U_Volume", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_EstimateGross", 0, _bookingCargo.GetValue("U_GrossWeight", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_Weight", 0, _bookingCargo.GetValue("U_BillingWeight", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_PackagedForm", 0, _bookingCargo.GetValue("U_PackForm", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoType", 0, _bookingCargo.GetValue("U_CargoType", i));

                    return;
                }
            }
        }
    }
}
