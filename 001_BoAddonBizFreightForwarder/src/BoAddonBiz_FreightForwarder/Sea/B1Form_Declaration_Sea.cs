/*
 * Drives the sea customs declaration form in SAP Business One. The overridden properties give the
 * base form class its header table, line table, object code and parent-link names. FormInfoSetting
 * describes the line matrix. The item handler recalculates a line total whenever column col_14 or
 * col_15 is edited. When the form opens in add mode from a parent form, InitializeForm follows
 * that form's ParentUID to a bill form. It copies the bill's header and lines into this document,
 * then queries the database for currency, contract and trade fields keyed by U_BaseEntry.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Data;
using BoAddonBiz_FreightForwarder.BusinessBase;

using SAPbobsCOM;
using SAPbouiCOM;

using SAPBoAddon;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Sea
{
    /// <summary>
    /// 海运报关单
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_SE_ApplyCustoms")]
    public partial class B1Form_Declaration_Sea : B1Form_BaseOperationSon
    {
        /// <summary>
        /// These overrides supply the base class with its configuration as fixed strings: the
        /// parent flag field, the user data source name, the header and line tables, and the object
        /// code.
        /// </summary>
        public override string FatherField
        {
            get
            {
                return "U_IsCustoms";
            }
        }
        public override string FatherUDS
        {
            get
            {
                return "OATC_UID";
            }
        }
        public override string ThisTableName
        {
            get
            {
                return "@PELVIVIO_SE_OATC";
            }
        }
        public override string ThisSubTableName
        {
            get
            {
                return "@PELVIVIO_SE_ATC1";
            }
        }
        public override string ThisSubTableName2
        {
            get
            {
                // No second line table name is given; the getter yields null.
                return null;
            }
        }

        public override string ThisObjectCode
        {
            get
            {
                return "PELVIVIO_SE_ApplyCustoms";
            }
        }

        public B1Form_Declaration_Sea()
        {
            // Both handlers are attached once per form instance, here in the constructor.
            frm_ChooseFormListEvent += new SAPBoAddon.IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Declaration_frm_ChooseFormListEvent);
            frm_ItemEvent += new SAPBoAddon.IB1FormEvents.B1ItemEventEventHandler(B1Form_Declaration_frm_ItemEvent);

        }

        void B1Form_Declaration_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // The handler acts only after SAP has applied the change, so the edited cell value is
            // already in the matrix.
            if (pVal.BeforeAction) return;

            if (pVal.ItemUID == "mtx_0")
            {
                if (pVal.ColUID == "col_14" || pVal.ColUID == "col_15")
                {
                    // ItemChanged skips events where the value did not change, and Row > 0 skips
                    // the title row because matrix rows are numbered from 1.
                    if (pVal.ItemChanged && pVal.Row > 0)
                    {
                        // The total is recalculated for the edited row only, against the line
                        // table bound to mtx_0.
                        Utils.CalcLineTotal(CurrentForm, "mtx_0", "@PELVIVIO_SE_ATC1", pVal.Row);
                    }
                }
            }
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_SE_ApplyCustoms";
            FormSetting.FormFileName = "PELVIVIO_SE_ApplyCustomsForm.srf";
            FormSetting.AutoGetObjectNextNumber = true;
            // Every matrix option is set before Add() registers the setting, so an option assigned
            // after Add() would not be part of the registered setting.
            FormSetting.MatrixSetting.MtxUID = "mtx_0";
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.MenuAddNewLine = false;

            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_12";
            FormSetting.MatrixSetting.AddLineAfterButtonPressed = true;
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";

            FormSetting.MatrixSetting.TableName = "@PELVIVIO_SE_ATC1";
            FormSetting.MatrixSetting.Add();

        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // Each combo takes its values and descriptions from the named table; item 57 lists
            // currencies from OCRN and the others list codes from user tables.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("57"), "DocCurrCod", "CurrName", "OCRN", "DocCurrCod");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("75"), "Code", "Name", "@PELVIVIO_FF_OTRM", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("77"), "Code", "Name", "@PELVIVIO_FF_BAMD", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("69"), "Code", "Name", "@PELVIVIO_FF_PAMD", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("877"), "Code", "Name", "@PELVIVIO_FF_OSUC", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("879"), "Code", "Name", "@PELVIVIO_FF_QTRT", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("877_1"), "Code", "Name", "@PELVIVIO_FF_OSUC", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("885"), "Code", "Name", "@PELVIVIO_FF_OSTM", "Code");

            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_0").Specific, "col_16", "Code", "Name", "@PELVIVIO_FF_OPRI");


            (CurrentForm.Items.Item("mtx_0").Specific as Matrix).AutoResizeColumns();

            // The base initialisation runs before any copying, so the parent data written below
            // overrides whatever defaults it set.
            base.InitializeForm(InitPar);
            Matrix_AutoAddLine();

            //有父单据： 复制父单信息至本单  
            if (!string.IsNullOrEmpty(InitPar.FatherFormUID) && CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
            {
                SAPbouiCOM.Form frm = null;
                // A FatherFormUID can hold several UIDs separated by ';' and only the first is
                // used; a UID with no ';' is used whole.
                frm = SBOApp.Forms.Item(InitPar.FatherFormUID.Split(new char[] { ';' })[0]);
                // The data is read from the form whose UID is stored in the intermediate form's
                // ParentUID user data source, not from the intermediate form itself.
                SAPbouiCOM.Form ffrm = SBOApp.Forms.Item(frm.DataSources.UserDataSources.Item("ParentUID").Value);

                CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OATC").SetValue("U_MainBill", 0, ffrm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OBNO").GetValue("U_MBLNumber", 0));
                CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OATC").SetValue("U_SplitBill", 0, ffrm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OBNO").GetValue("U_SBLNumber", 0));



                DBDataSource dbds1 = ffrm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OBNO");
                DBDataSource dbds2 = CurrentForm.DataSources.DBDataSources.Item(this.ThisTableName);

                // Each entry pairs a bill field with a declaration field of a different name, for
                // example the bill's U_TotalWeight with the declaration's U_GrossWeight.
                Dictionary<string, string> convertT = new Dictionary<string, string>();
                convertT.Add("U_TotalAmount", "U_CargoValue");
                convertT.Add("U_TotalNumber", "U_Quantity");
                convertT.Add("U_TotalWeight", "U_GrossWeight");
                convertT.Add("U_TotalNetWeight", "U_BillingWeight");
                // U_BaseEntry and U_BaseSerial are passed as exceptions so the copy leaves them as
                // they are in this header.
                List<string> dbds2excepts = new List<string> { "U_BaseEntry", "U_BaseSerial" };
                Utils.CopyDBDS(dbds1, dbds2, null, dbds2excepts, convertT, true);
                // This runs after the bulk copy, so the bill's ship name always ends up in
                // U_Voyage.
                dbds2.SetValue("U_Voyage", 0, dbds1.GetValue("U_ShipsName", 0));


                DBDataSource dbds1Son = ffrm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO1");
                DBDataSource dbds2Son = CurrentForm.DataSources.DBDataSources.Item(this.ThisSubTableName);
                Dictionary<string, string> convertTSon = new Dictionary<string, string>();
                convertTSon.Add("U_ProductName", "U_CargoName");
                convertTSon.Add("U_ProducEName", "U_CargoEName");
                // Clearing first drops any existing line, such as an automatically added empty
                // one, so the lines come only from the bill.
                dbds2Son.Clear();

                Utils.CopyDBDS(dbds1Son, dbds2Son, null, null, convertTSon, false);


                Recordset rsb = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                int baseEntry;
                // If U_BaseEntry is empty or not numeric, baseEntry stays 0 and the query then
                // looks for DocEntry 0.
                int.TryParse(CurrentForm.DataSources.DBDataSources.Item(this.ThisTableName).GetValue("U_BaseEntry", 0).Trim(), out baseEntry);
                // The left joins keep the bill row even when it has no lines or no linked ODLG
                // document, and ISNULL turns each missing value into an empty string. A bill with
                // three lines yields three rows, and only the first row's values are read below.
                string sql = string.Format("select ISNULL(t1.U_ConNumber,'') as U_ConNumber,ISNULL(t1.U_Currency,'') as U_Currency,ISNULL(t2.U_TrandeMethod,'') as U_TrandeMethod, ISNULL(t2.U_Bargain,'') as U_Bargain " +
                               " from [@PELVIVIO_SE_OBNO] t0 left join [@PELVIVIO_SE_BNO1] t1 on t1.DocEntry = t0.DocEntry left join [@PELVIVIO_SE_ODLG] t2 on t0.U_BaseEntry = t2.DocEntry " +
                               " where t0.DocEntry = {0}", baseEntry);
                rsb.DoQuery(sql);
                if (rsb.RecordCount > 0)
                {
                    //币种
                    CurrentForm.DataSources.DBDataSources.Item(this.ThisTableName).SetValue("U_Currency", 0, rsb.Fields.Item("U_Currency").Value.ToString());
                    //合约号
                    CurrentForm.DataSources.DBDataSources.Item(this.ThisTableName).SetValue("U_ContractNo", 0, rsb.Fields.Item("U_ConNumber").Value.ToString());
                    //成交方式
                    CurrentForm.DataSources.DBDataSources.Item(this.ThisTableName).SetValue("U_TradeMethod", 0, rsb.Fields.Item("U_TrandeMethod").Value.ToString());
                    //贸易条款
                    CurrentForm.DataSources.DBDataSources.Item(this.ThisTableName).SetValue("U_BargainMethod", 0, rsb.Fields.Item("U_Bargain").Value.ToString());

                }
                (CurrentForm.Items.Item("mtx_0").Specific as Matrix).LoadFromDataSource();
            }
        }
    }

}
