/*
 * Drives the arrive-port form by binding it to the @PELVIVIO_FF_OARP header table and, when it is
 * opened from a parent form, pre-filling that header from the original business document.
 * InitializeForm reaches that document in two hops. The first is the nearest parent form named in
 * FatherFormUID. The second is the form whose UID that parent keeps in its ParentUID user data
 * source. Both forms are kept in fields, and SetDBDSValue does each field copy. NoticeDate writes
 * back to the original document through its open form's data source, and UpdateMainOrderData
 * writes back by a direct SQL update.
 */
using System;
using SAPbobsCOM;
using System.Data;
using System.Xml.Serialization;
using System.Xml.XPath;
using System.ServiceModel;
using System.ServiceModel.Activation;
using System.ServiceModel.Dispatcher;
using SAPbouiCOM;
using SAPBoAddon;
using SAPBoAddon.B1Assistant;
using BoAddonBiz_FreightForwarder.Cost;
using BoAddonBiz_FreightForwarder.BusinessBase;
using System.Security.AccessControl;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 到港 Form 
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_FF_ArrivePort")]
    public partial class B1Form_ArrivePort : B1Form_BaseOperationSon
    {
        SAPBoAddon.B1FormInitializePar oInit;

        SAPbouiCOM.Form listForm; //提单号界面
        SAPbouiCOM.Form BNOForm; //业务原始单据

        /// <summary>
        /// These overrides give the base class fixed table, object and field names. Both sub-table
        /// names return null, so only a header table is declared.
        /// </summary>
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
                return "@PELVIVIO_FF_OARP";
            }
        }

        public override string ThisObjectCode
        {
            get
            {
                return "PELVIVIO_FF_ArrivePort";
            }
        }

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

        /// <summary>
        /// Subscribes three handlers to the base class events, once per instance at construction.
        /// </summary>
        public B1Form_ArrivePort()
        {
            base.frm_ChooseFormListEvent += new SAPBoAddon.IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_ArrivePort_frm_ChooseFormListEvent);
            base.frm_ItemEvent += new SAPBoAddon.IB1FormEvents.B1ItemEventEventHandler(B1Form_ArrivePort_frm_ItemEvent);
            base.frm_FormDataEvent += new SAPBoAddon.IB1FormEvents.B1FormDataEventEventHandler(B1Form_ArrivePort_frm_FormDataEvent);
        }

        /// <summary>
        /// Copies the given item's value into U_NoticeDate of the original document's header, at
        /// that data source's current row. It relies on BNOForm, which InitializeForm sets only
        /// when the form was opened from a parent.
        /// </summary>
        private void NoticeDate(string ItemUID)
        {
            string value = SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, ItemUID).ToString();

            SAPbouiCOM.DBDataSource form01 = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OBNO"); //通知接单单头

            form01.SetValue("U_NoticeDate", form01.Offset, value);
        }


        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_ArrivePort";
            FormSetting.FormFileName = "PELVIVIO_FF_ArrivePortForm.srf";
            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(SAPBoAddon.B1FormInitializePar InitPar)
        {

            //初始化智能下拉框
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("109"), "Code", "Name", "@PELVIVIO_FF_CATY", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("67"), "Code", "Name", "@PELVIVIO_FF_OPCT", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("x-57"), "Code", "Name", "@PELVIVIO_FF_OMOT", "Code");

            // Repeats the previous call on item x-57, adding a condition string on U_Type.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("x-57"), "Code", "Name", "@PELVIVIO_FF_OMOT", "Code", null, "U_Type='Air' or U_Type IS NULL");

            base.InitializeForm(InitPar);
            oInit = InitPar;

            // Pre-filling happens only when a parent form UID was passed; opened on its own, the
            // form leaves listForm and BNOForm null.
            if (!string.IsNullOrEmpty(InitPar.FatherFormUID))
            {
                // FatherFormUID can hold several UIDs separated by ';'. Only the first is used as
                // the nearest parent, e.g. "F_12" from "F_12;F_7".
                listForm = (SAPbouiCOM.Form)SBOApp.Forms.Item(InitPar.FatherFormUID.Split(';')[0]); //最近的界面
                // The nearest parent stores the original document's form UID in its ParentUID user
                // data source, which is how the second hop finds it.
                BNOForm = SBOApp.Forms.Item(listForm.DataSources.UserDataSources.Item("ParentUID").Value); //最开始的界面（业务原始单据）

                SAPbouiCOM.DBDataSource BNOForm_DB1 = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OBNO"); //通知接单单头
                SAPbouiCOM.DBDataSource BNOForm_DB2 = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_BNO1"); //业务原始单据-1
                SAPbouiCOM.DBDataSource BNOForm_DB3 = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_BNO4"); //业务原始单据-4
                SAPbouiCOM.DBDataSource ArrivePortForm = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);

                // Receiver fields are copied from the BNO4 source only when it is not null. The
                // BNO1 and OBNO sources below are used without this check.
                if (BNOForm_DB3 != null)
                {
                    SetDBDSValue(ArrivePortForm, BNOForm_DB3, "U_SBLReceiverCode", "U_ReceiverCode");
                    SetDBDSValue(ArrivePortForm, BNOForm_DB3, "U_SBLReceiverName", "U_Receiver");
                }


                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_MBLEntry", "U_MBLEntry");
                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_MBLNumber", "U_MBLNumber");
                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_SBLNumber", "U_SBLNumber");
                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_CargoNumber", "U_Quantity");
                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_RoughWeight", "U_GrossWeight");
                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_NetWeight", "U_BillingWeight");
                SetDBDSValue(ArrivePortForm, BNOForm_DB2, "U_CargoType", "U_CargoType");
                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_DelegateCardCode", "U_DelegateCardCode");
                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_DelegateCardName", "U_DelegateCardName");
                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_EndDelegateCode", "U_EndDelegateCode");
                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_EndDelegateName", "U_EndDelegateName");
                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_EndPortCode", "U_EndPortCode");
                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_EndPortThCode", "U_EndPortThCode");
                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_EndPort", "U_EndPort");
                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_ETA", "U_ETA");
                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_ATA", "U_ATA");
                // U_InStockDate is seeded from the same source ATA value as U_ATA.
                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_InStockDate", "U_ATA");
                SetDBDSValue(ArrivePortForm, BNOForm_DB2, "U_CargoType", "U_CargoType");
                SetDBDSValue(ArrivePortForm, BNOForm_DB1, "U_ReleaseAfterPay", "U_ReleaseAfterPay");

                SetTransit();

                // PackType is copied only when non-empty, and unlike SetDBDSValue it overwrites
                // whatever U_PackForm already holds.
                if (!string.IsNullOrEmpty(BNOForm.DataSources.UserDataSources.Item("PackType").ValueEx))
                {
                    ArrivePortForm.SetValue("U_PackForm", ArrivePortForm.Offset, BNOForm.DataSources.UserDataSources.Item("PackType").ValueEx);
                }
            }
        }

        /// <summary>
        /// 给接受目标界面的目标字段赋值为原始界面的值
        /// </summary>
        /// <param name="Dbds_Target">接受界面</param>
        /// <param name="Dbds_From">赋值界面</param>
        /// <param name="Field_Target">接受界面-字段</param>
        /// <param name="Field_From">赋值界面-字段</param>
        private void SetDBDSValue(SAPbouiCOM.DBDataSource Dbds_Target, SAPbouiCOM.DBDataSource Dbds_From, string Field_Target, string Field_From)
        {
            // A target that parses as a nonzero decimal is kept, and anything else is replaced.
            // E.g. "12" stays, while "0", "0.00", an empty string or text such as "ABC" is
            // overwritten with the trimmed source value.
            decimal d = 0;
            if (decimal.TryParse(Dbds_Target.GetValue(Field_Target, Dbds_Target.Offset), out d))
            {
                if (d != 0 && Dbds_Target.GetValue(Field_Target, Dbds_Target.Offset).Trim() != "")
                {
                    return; //若原字段有值
                }
            }

            // Reads and writes at each data source's current Offset, so both forms must already be
            // positioned on the row to copy.
            Dbds_Target.SetValue(Field_Target, Dbds_Target.Offset, Dbds_From.GetValue(Field_From, Dbds_From.Offset).Trim());
        }

        /// <summary>
        /// Writes this form's item 55 straight into U_ATA of the OBNO row whose DocEntry is in item
        /// l_base, without going through the open document form.
        /// </summary>
        private void UpdateMainOrderData()
        {
            string mBLEntry = SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "l_base").ToString();
            string aTA = SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "55").ToString();

            int docEntry;
            // A blank or non-numeric l_base, e.g. "12a", ends the method with no update.
            if (!int.TryParse(mBLEntry.Trim(), out docEntry))
            {
                return;
            }

            // An empty value becomes the SQL literal null, which clears the column. Otherwise the
            // text is quoted with each single quote doubled, so ab'c becomes 'ab''c'.
            if (string.IsNullOrWhiteSpace(aTA))
            {
                aTA = "null";
            }
            else
            {
                aTA = "'" + aTA.Replace("'", "''") + "'";
            }

            Recordset RecordsetPassFee = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            RecordsetPassFee.DoQuery("UPDATE [@PELVIVIO_FF_OBNO] SET U_ATA = " + aTA + " Where DocEntry = " + docEntry);
        }
    }
}
