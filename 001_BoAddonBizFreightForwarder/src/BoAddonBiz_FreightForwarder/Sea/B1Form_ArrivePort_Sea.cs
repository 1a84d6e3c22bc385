/*
 * Drives the sea arrival-port form, whose only table is the header @PELVIVIO_SE_OARP. When the
 * form is opened from a list form, InitializeForm follows the list form's ParentUID to the bill
 * form. In add mode it copies bill, weight, party, port and date fields from the bill form's
 * @PELVIVIO_SE_OBNO, BNO1 and BNO4 data sources into the arrival header. It then calls SetTransit,
 * and fills the notifier from BNO4 when the arrival record has none. The init parameters, list
 * form and bill form are kept in fields after initialization.
 */
using System;
using SAPBoAddon;
using SAPbouiCOM;
using SAPbobsCOM;
using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder.Sea
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_SE_ArrivePort")]
    public partial class B1Form_ArrivePort_Sea : B1Form_BaseOperationSon
    {
        #region Variables

        /// <summary>
        /// Set in InitializeForm. listForm and BNOForm stay null unless a father form UID was
        /// passed.
        /// </summary>
        SAPBoAddon.B1FormInitializePar oInit;
        SAPbouiCOM.Form listForm;
        SAPbouiCOM.Form BNOForm;
        #endregion
        #region Properites

        public override string FatherField
        {
            get
            {
                return "U_IsArrivePort";
            }
        }
        public override string FatherUDS
        {
            get
            {
                return "OARP_UID";
            }
        }
        public override string ThisTableName
        {
            get
            {
                return "@PELVIVIO_SE_OARP";
            }
        }
        public override string ThisObjectCode
        {
            get
            {
                return "PELVIVIO_SE_ArrivePort";
            }
        }
        /// <summary>
        /// Both sub table names are null, so this form works only on its header table.
        /// </summary>
        public override string ThisSubTableName
        {
            get
            {
                return null;
            }
        }
        public override string ThisSubTableName2
        {
            get
            {
                return null;
            }
        }

        #endregion

        public B1Form_ArrivePort_Sea()
        {
            // Only choose-from-list and item events are handled here; unlike the storage form, no
            // form data handler is attached.
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_ArrivePort_frm_ChooseFormListEvent);
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_ArrivePort_frm_ItemEvent);
        }
        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_SE_ArrivePort";
            // Only the form type and screen file are set here; no mode or status item settings are
            // given before the base call.
            FormSetting.FormFileName = "PELVIVIO_SE_ArrivePortForm.srf";
            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // The three combo boxes are filled before base.InitializeForm runs: item 109 from
            // @PELVIVIO_FF_CATY, item 67 from @PELVIVIO_FF_OPCT and x-57 from @PELVIVIO_FF_OMOT.
            Utils.InitialItemComboBox(this.SBOCompany,
                this.CurrentForm.Items.Item("109"),
                "Code",
                "Name",
                "@PELVIVIO_FF_CATY",
                "Code", null, null, true, true, true);

            Utils.InitialItemComboBox(this.SBOCompany,
                this.CurrentForm.Items.Item("67"),
                "Code",
                "Name",
                "@PELVIVIO_FF_OPCT",
                "Code", null, null, true, true, true);

            Utils.InitialItemComboBox(this.SBOCompany,
                this.CurrentForm.Items.Item("x-57"),
                "Code",
                "Name",
                "@PELVIVIO_FF_OMOT",
                "Code", null, null, true, true, true);

            base.InitializeForm(InitPar);

            oInit = InitPar;
            if (!string.IsNullOrEmpty(InitPar.FatherFormUID))
            {
                // Only the part before the first ';' names the list form. Its ParentUID user data
                // source holds the UID of the bill form whose data is copied.
                listForm = (SAPbouiCOM.Form)SBOApp.Forms.Item(InitPar.FatherFormUID.Split(';')[0]);
                BNOForm = (SAPbouiCOM.Form)SBOApp.Forms.Item(listForm.DataSources.UserDataSources.Item("ParentUID").Value);

                //新增时获取提单字段
                SAPbouiCOM.DBDataSource MBLDS = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OBNO");

                // Line data source of the bill form; only its row 0 is read, for the cargo type.
                SAPbouiCOM.DBDataSource SBLDS = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO1");

                SAPbouiCOM.DBDataSource ArrPortDS = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);

                // The copied fields, the SBL receiver from row 0 of BNO4 among them, are filled
                // only in add mode, so saved records keep their own values.
                if (this.CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
                {
                    CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OARP").SetValue("U_SBLReceiverCode", 0,
                        BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO4").GetValue("U_ReceiverCode", 0));

                    CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OARP").SetValue("U_SBLReceiverName", 0,
                        BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO4").GetValue("U_Receiver", 0));

                    // Field names differ between the tables: U_Quantity feeds U_CargoNumber,
                    // U_GrossWeight feeds U_RoughWeight and U_BillingWeight feeds U_NetWeight.
                    ArrPortDS.SetValue("U_MBLEntry", 0, MBLDS.GetValue("U_MBLEntry", 0));
                    ArrPortDS.SetValue("U_MBLNumber", 0, MBLDS.GetValue("U_MBLNumber", 0));
                    ArrPortDS.SetValue("U_SBLNumber", 0, MBLDS.GetValue("U_SBLNumber", 0));
                    ArrPortDS.SetValue("U_CargoNumber", 0, MBLDS.GetValue("U_Quantity", 0));

                    ArrPortDS.SetValue("U_RoughWeight", 0, MBLDS.GetValue("U_GrossWeight", 0));
                    ArrPortDS.SetValue("U_NetWeight", 0, MBLDS.GetValue("U_BillingWeight", 0));
                    ArrPortDS.SetValue("U_CargoType", 0, SBLDS.GetValue("U_CargoType", 0));

                    ArrPortDS.SetValue("U_DelegateCardCode", 0, MBLDS.GetValue("U_DelegateCardCode", 0));
                    ArrPortDS.SetValue("U_DelegateCardName", 0, MBLDS.GetValue("U_DelegateCardName", 0));
                    ArrPortDS.SetValue("U_EndDelegateCode", 0, MBLDS.GetValue("U_EndDelegateCode", 0));

                    ArrPortDS.SetValue("U_EndDelegateName", 0, MBLDS.GetValue("U_EndDelegateName", 0));
                    ArrPortDS.SetValue("U_EndPortCode", 0, MBLDS.GetValue("U_EndPortCode", 0));
                    ArrPortDS.SetValue("U_EndPortThCode", 0, MBLDS.GetValue("U_EndPortThCode", 0));

                    ArrPortDS.SetValue("U_EndPort", 0, MBLDS.GetValue("U_EndPort", 0));

                    ArrPortDS.SetValue("U_ETA", 0, MBLDS.GetValue("U_ETA", 0));

                    ArrPortDS.SetValue("U_ATA", 0, MBLDS.GetValue("U_ATA", 0));
                    // The in-stock date is read back from the ATA just set above, so it starts as
                    // the bill's ATA. This step must stay after the ATA copy or it would pick up
                    // the previous value.
                    ArrPortDS.SetValue("U_InStockDate", 0, CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OARP").GetValue("U_ATA", 0));
                }
                // SetTransit is called in any form mode whenever a father form is given, not only
                // in add mode.
                SetTransit();

                SAPbouiCOM.DBDataSource NotifierDS = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO4");
                // The notifier is read at BNO4's current Offset, while the receiver copied above
                // comes from its row 0.
                string Notifier = NotifierDS.GetValue("U_Notifier", NotifierDS.Offset).Trim();
                string SBLNotifierName = ArrPortDS.GetValue("U_SBLNotifierName", ArrPortDS.Offset).Trim();
                // A stored notifier name is never overwritten. For an empty U_SBLNotifierName and
                // a BNO4 notifier "ABC", both code and name are copied. If the arrival record
                // already has a name, or BNO4 has no notifier, nothing changes.
                if (string.IsNullOrEmpty(SBLNotifierName) && !string.IsNullOrEmpty(Notifier))
                {
                    ArrPortDS.SetValue("U_SBLNotifierCode", ArrPortDS.Offset, NotifierDS.GetValue("U_NotifierCode", NotifierDS.Offset).Trim());
                    ArrPortDS.SetValue("U_SBLNotifierName", ArrPortDS.Offset, NotifierDS.GetValue("U_Notifier", NotifierDS.Offset).Trim());
                }
            }
        }
    }
}
