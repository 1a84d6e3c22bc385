/*
 * Drives the sea pickup child form. The overrides name its table and object for the base class.
 * InitializeForm fills the combo boxes and copies defaults from the grandparent form, whose
 * @PELVIVIO_SE_OBNO header and @PELVIVIO_SE_BNO1 cargo lines are the data source. Forms are found
 * through a chain of ParentUID user data sources. The cargo combo lists the grandparent's lines by
 * LineId, and SelectCargo copies the chosen line into this form's single record.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using SAPbouiCOM;
using SAPbobsCOM;
using BoAddonBiz_FreightForwarder.BusinessBase;
using System.Text.RegularExpressions;

namespace BoAddonBiz_FreightForwarder.Sea
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_SE_Pickup")]
    public partial class B1Form_Pickup_Sea : B1Form_BaseOperationSon
    {
        /// <summary>
        /// Both sub table names are null; the form's data lives in the header table named by
        /// ThisTableName.
        /// </summary>
        public override string ThisSubTableName
        {
            get { return null; }
        }
        public override string ThisSubTableName2
        {
            get { return null; }
        }
        /// <summary>
        /// Passed to the base class together with ThisTableName and ThisObjectCode.
        /// </summary>
        public override string FatherField
        {
            get { return "U_IsPickup"; }
        }
        public override string FatherUDS
        {
            get { return "OPUP_UID"; }
        }

        public override string ThisTableName
        {
            get { return "@PELVIVIO_SE_OPUP"; }
        }

        public override string ThisObjectCode
        {
            get { return "PELVIVIO_SE_Pickup"; }
        }

        public B1Form_Pickup_Sea()
        {
            this.frm_ChooseFormListEvent += B1Form_Pickup_frm_ChooseFormListEvent;
            this.frm_ItemEvent += B1Form_Pickup_frm_ItemEvent;
        }
        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_SE_Pickup";
            FormSetting.FormFileName = "PELVIVIO_SE_PickupForm.srf";
            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(SAPBoAddon.B1FormInitializePar InitPar)
        {
            //包装计价类型
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("95"), "Code", "Name", "@PELVIVIO_FF_OPRI", "Code", null, "U_Type = N'Number' OR U_Type = N'Pack'", true, false, true);
            // The package pricing combo is filled first, then base initialization runs, and only
            // then are defaults written.
            base.InitializeForm(InitPar);
            // A new record starts with U_Weight 0; if a cargo line is selected below, SelectCargo
            // overwrites it with that line's billing weight.
            if (CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
            {
                ((SAPbouiCOM.DBDataSource)CurrentForm.DataSources.DBDataSources.Item(ThisTableName)).SetValue("U_Weight", 0, "0");
            }
            // FatherFormUID may hold several form IDs joined by ';', and only the first is taken
            // as the parent, e.g. "F_12;F_7" gives F_12. The grandparent is the form whose UID the
            // parent stores in ParentUID.
            SAPbouiCOM.Form FrmParent = SBOApp.Forms.Item(InitPar.FatherFormUID.Split(';')[0]);//大宗父菜单
            SAPbouiCOM.Form FrmGParent = SBOApp.Forms.Item(FrmParent.DataSources.UserDataSources.Item("ParentUID").Value);//用户数据源获取父菜单
            // U_EnterWareNumber takes the grandparent header's trimmed U_MBLNumber only when it is
            // blank, so a number that is already there is kept.
            if (!string.IsNullOrEmpty(InitPar.FatherFormUID))
            {
                DBDataSource DS = FrmGParent.DataSources.DBDataSources.Item("@PELVIVIO_SE_OBNO");
                DBDataSource DSTHIS = (DBDataSource)CurrentForm.DataSources.DBDataSources.Item(ThisTableName);
                if (string.IsNullOrWhiteSpace(DSTHIS.GetValue("U_EnterWareNumber", DSTHIS.Offset)))
                {
                    DSTHIS.SetValue("U_EnterWareNumber", DSTHIS.Offset, DS.GetValue("U_MBLNumber", DS.Offset).Trim());
                }
            }
            SAPbouiCOM.ComboBox EXDS = CurrentForm.Items.Item("1000007").Specific;
            // Each grandparent cargo line becomes a combo entry, with LineId as the value and the
            // text of U_CargoName before the first carriage return as the description; a name such
            // as "Steel pipe" followed by a carriage return and "Bundled" shows as "Steel pipe".
            for (int i = 0; i < FrmGParent.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO1").Size; i++)
            {
                EXDS.ValidValues.Add(FrmGParent.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO1").GetValue("LineId", i).Trim(), Regex.Split(FrmGParent.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO1").GetValue("U_CargoName", i).Trim(), "\r")[0]);
            }
            // Only a form in add mode with at least one cargo line selects the first entry and
            // copies its data; in other modes the saved values stay.
            if (EXDS.ValidValues.Count > 0 && CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
            {
                EXDS.Select(0, BoSearchKey.psk_Index);
                SelectCargo();
            }
        }

        /// <summary>
        /// Stores the selected LineId in U_BaseLine, then scans the grandparent's cargo lines for
        /// that LineId and copies its values, some under other field names, e.g. U_GrossWeight to
        /// U_EstimateGross and U_BillingWeight to U_Weight. If no line matches, only U_BaseLine
        /// changes.
        /// </summary>
        private void SelectCargo()
        {
            SAPbouiCOM.ComboBox EXDS = CurrentForm.Items.Item("1000007").Specific;
            string BaseLine = EXDS.Value.Trim();
            ((SAPbouiCOM.DBDataSource)CurrentForm.DataSources.DBDataSources.Item(ThisTableName)).SetValue("U_BaseLine", 0, BaseLine);
            // The grandparent is reached through this form's ParentUID and then the parent's, not
            // through FatherFormUID as in InitializeForm.
            SAPbouiCOM.Form frmP = SBOApp.Forms.Item(CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value);
            SAPbouiCOM.Form frmGP = SBOApp.Forms.Item(frmP.DataSources.UserDataSources.Item("ParentUID").Value);
            SAPbouiCOM.DBDataSource DS = frmGP.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO1");
            for (int i = 0; i < DS.Size; i++)
            {
                if (DS.GetValue("LineId", i).Trim() == BaseLine)
                {
                    ((SAPbouiCOM.DBDataSource)CurrentForm.DataSources.DBDataSources.Item(ThisTableName)).SetValue("U_CargoSize", 0, DS.GetValue("U_CargoSize", i));
                    ((SAPbouiCOM.DBDataSource)CurrentForm.DataSources.DBDataSources.Item(ThisTableName)).SetValue("U_CargoQuantity", 0, DS.GetValue("U_Quantity", i));
                    ((SAPbouiCOM.DBDataSource)CurrentForm.DataSources.DBDataSources.Item(ThisTableName)).SetValue("U_TotalVolumn", 0, DS.GetValue("U_Volume", i));
                    ((SAPbouiCOM.DBDataSource)CurrentForm.DataSources.DBDataSources.Item(ThisTableName)).SetValue("U_EstimateGross", 0, DS.GetValue("U_GrossWeight", i));
                    ((SAPbouiCOM.DBDataSource)CurrentForm.DataSources.DBDataSources.Item(ThisTableName)).SetValue("U_Weight", 0, DS.GetValue("U_BillingWeight", i));
                    ((SAPbouiCOM.DBDataSource)CurrentForm.DataSources.DBDataSources.Item(ThisTableName)).SetValue("U_PackagedForm", 0, DS.GetValue("U_PackForm", i));
                    ((SAPbouiCOM.DBDataSource)CurrentForm.DataSources.DBDataSources.Item(ThisTableName)).SetValue("U_CargoType", 0, DS.GetValue("U_CargoType", i));
                    // The first matching line wins; later lines with the same LineId are ignored.
                    break;
                }
            }
        }
    }
}
