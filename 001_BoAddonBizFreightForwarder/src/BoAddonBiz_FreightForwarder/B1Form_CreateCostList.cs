/*
 * Lets the user pick a fee scheme or a quotation for the parent window's customer, then copies
 * that document's fee lines into the parent cost window's receivable or payable matrix.
 * InitializeForm copies ParentUID, CardCode and CardName from the parent and sets BaseType to "S"
 * before LoadList fills the grid. AddDataToParentForm reads the parent and the parent's own parent
 * to choose table names and quantity sources, queries the lines, and for each one creates an order
 * line through AddLine_MatrixBindDataTable, fills it and writes it to the parent's DataTable and
 * matrix. The shared field line carries each new order line from that call into the loop body, so
 * the call must come first each time. After the loop the parent totals are recomputed and this
 * window closes.
 */
using System;
using System.Linq;
using SAPbouiCOM;
using System.Windows.Forms;
using SAPbobsCOM;

namespace BoAddonBiz_FreightForwarder
{
    public partial class B1Form_CreateCostList : SAPBoAddon.B1Form
    {
        /// <summary>
        /// Holds the order line made by the latest AddLine_MatrixBindDataTable call;
        /// AddDataToParentForm fills it right after that call, and the next call replaces it.
        /// </summary>
        private BoAddonBiz_FreightForwarder.Cost.Bo.OrderLine line;
        /// <summary>
        /// Every save is accepted; no form data is checked.
        /// </summary>
        protected override bool BeforeSaveCheckFormData()
        {
            return true;
        }

        protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {
        }

        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            // FormType names this window type and FormFileName the .srf layout it is built from.
            FormSetting.FormType = "PELVIVIO_FF_CreateCostList";
            FormSetting.FormFileName = "PELVIVIO_FF_CreateCostListForm.srf";
        }

        /// <summary>
        /// The father form must have CardCode and CardName user data sources, because both are read
        /// from it here.
        /// </summary>
        protected override void InitializeForm(SAPBoAddon.B1FormInitializePar InitPar)
        {
            // 费用录入窗口打开：记录父窗口与客户，先列出费用方案
            SAPbouiCOM.Form oParentForm = SBOApp.Forms.Item(InitPar.FatherFormUID);
            CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value = InitPar.FatherFormUID;
            CurrentForm.DataSources.UserDataSources.Item("CardCode").Value = oParentForm.DataSources.UserDataSources.Item("CardCode").ValueEx;
            CurrentForm.DataSources.UserDataSources.Item("CardName").Value = oParentForm.DataSources.UserDataSources.Item("CardName").ValueEx;
            // "S" makes AddDataToParentForm run the fee scheme query; any other value runs the
            // quotation query.
            CurrentForm.DataSources.UserDataSources.Item("BaseType").Value = "S";
            LoadList();
        }
        public B1Form_CreateCostList()
        {
            // Item events go to B1Form_CreateCostList_frm_ItemEvent for the life of this form.
            this.frm_ItemEvent += B1Form_CreateCostList_frm_ItemEvent;
        }
        /// <summary>
        /// 查找
        /// </summary>
        /// <param name="FormUID"></param>
        private void ListFind(string FormUID)
        {
            SBOApp.Forms.Item(FormUID);

            // The values of items "5" and "6" are read as text and passed with grid "Grid" and
            // data table "Table" to GridTableFindRow.
            string Value5 = SAPBoAddon.B1Assistant.Item.GetValue(FormUID, "5").ToString();
            string Value6 = SAPBoAddon.B1Assistant.Item.GetValue(FormUID, "6").ToString();

            SAPBoAddon.B1Assistant.Grid.GridTableFindRow(FormUID, "Grid", "Table", Value5, Value6);
        }
        /// <summary>
        /// 回写费用列表
        /// </summary>
        /// <param name="FormUID"></param>
        private void AddDataToParentForm(string FormUID)
        {
            #region 定义窗口
            SAPbouiCOM.Form oForm;
            SAPbouiCOM.Form oParentForm;
            SAPbouiCOM.Form oGrandForm;
            Grid oGrid;
            Matrix oParentMatrixReceive;
            Matrix oParentMatrixPay;
            Recordset oRecordSet = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            #endregion

            string BaseType = string.Empty;
            int BaseEntry = -1;
            oForm = SBOApp.Forms.Item(FormUID);
            oGrid = oForm.Items.Item("Grid").Specific;

            // The parent must have a ParentUID user data source too, or the grandparent cannot be
            // found.
            oParentForm = SBOApp.Forms.Item(oForm.DataSources.UserDataSources.Item("ParentUID").Value);
            oGrandForm = SBOApp.Forms.Item(oParentForm.DataSources.UserDataSources.Item("ParentUID").Value);

            oParentMatrixReceive = oParentForm.Items.Item("mtx_0").Specific;
            oParentMatrixPay = oParentForm.Items.Item("mtx_1").Specific;
            SAPbouiCOM.DataTable oDataTableReceive = oParentForm.DataSources.DataTables.Item("DT_Rece");
            SAPbouiCOM.DataTable oDataTablePay = oParentForm.DataSources.DataTables.Item("DT_Pay");
            SAPbouiCOM.DBDataSource oBaseDataSource = null;


            // Only the first selected row, in row order, is used; its DocEntry becomes BaseEntry.
            int SelectedRow = oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder);
            BaseType = oForm.DataSources.UserDataSources.Item("BaseType").Value;

            BaseEntry = oGrid.DataTable.GetValue("DocEntry", SelectedRow);

            // The FF table names are the default. An SE grandparent switches all five names and
            // reads price from U_Price; an LN grandparent switches the four table names but keeps
            // U_Value. For example, an LN form gives OQOT = PELVIVIO_LN_OQOT and Price = U_Value.
            string OQOT = "PELVIVIO_FF_OQOT";
            string QOT1 = "PELVIVIO_FF_QOT1";
            string QOT2 = "PELVIVIO_FF_QOT2";
            string Price = "U_Value";
            string OBNO = "@PELVIVIO_FF_OBNO";
            if (oGrandForm.TypeEx == "PELVIVIO_SE_BusinessOpera")
            {
                OQOT = "PELVIVIO_SE_OQOT";
                QOT1 = "PELVIVIO_SE_QOT1";
                QOT2 = "PELVIVIO_SE_QOT2";
                Price = "U_Price";
                OBNO = "@PELVIVIO_SE_OBNO";
            }
            if (oGrandForm.TypeEx == "PELVIVIO_LN_BusinessOpera")
            {
                OQOT = "PELVIVIO_LN_OQOT";
                QOT1 = "PELVIVIO_LN_QOT1";
                QOT2 = "PELVIVIO_LN_QOT2";
                OBNO = "@PELVIVIO_LN_OBNO";
            }
            // The OBNO data source on the grandparent supplies billing weight, quantity and volume
            // from its current Offset row.
            oBaseDataSource = oGrandForm.DataSources.DBDataSources.Item(OBNO);
            // Declared once for all lines; SetQuantityByUnit assigns it on every branch, so no
            // value carries over from the previous line.
            double quantity = 1;
            #region 选择费用明细 根据单号取出报价单或采购单数据
            // Fee scheme query: only schemes with Status 'O'. The LEFT JOIN to FEE2 keeps fee
            // lines that have no price line, and code bars come from OITM by item code.
            if (BaseType == "S")
            {
                oRecordSet.DoQuery(@"SELECT T1.DocEntry,T1.LineId,T1.U_ItemCode,T3.CodeBars U_CodeBars,T1.U_ItemName ,T2.U_Currency,T2.U_Price,T2.U_Unit
                            FROM [@PELVIVIO_FF_OFEE] T0
	                            INNER JOIN [@PELVIVIO_FF_FEE1] T1 ON T0.DocEntry = T1.DocEntry
	                            LEFT JOIN [@PELVIVIO_FF_FEE2] T2 ON T1.DocEntry = T2.DocEntry And T1.LineId = T2.U_LineID
                                LEFT JOIN OITM T3 ON T1.U_ItemCode = T3.ItemCode 
                            Where T0.Status = 'O' And T0.DocEntry = " + BaseEntry + "");
            }
            else
            {
                // Any other base type reads a quotation, and only a quotation whose status is 'R'.
                // The fee item is the fee line's name (its item code from OITM by that name);
                // currency, price and unit (the condition) come from the price lines under each
                // fee line, so one fee line appears once per price line.
                oRecordSet.DoQuery(string.Format(@"SELECT T1.DocEntry,T1.LineId,T3.ItemCode U_ItemCode,T3.CodeBars U_CodeBars,T1.U_ItemName, T2.U_Currency,T2.{4} U_Price,T2.U_Condition U_Unit
                                FROM [@{0}] T0
	                                INNER JOIN [@{1}] T1 ON T0.DocEntry = T1.DocEntry
                                    INNER JOIN [@{2}] T2 ON T1.DocEntry = T2.DocEntry And T1.LineId = T2.U_FatherLineId
                                    LEFT JOIN OITM T3 ON T1.U_ItemName = T3.ItemName 
                                Where T0.U_Status = 'R' And T0.DocEntry = {3}", OQOT, QOT1, QOT2, BaseEntry, Price));
            }
            #endregion
            // BoEntry is parsed with int.Parse for every added line, so an empty or non-numeric
            // value throws a FormatException inside the loop.
            string BoEntry = oParentForm.DataSources.UserDataSources.Item("BoEntry").ValueEx.Trim();
            string BoType = oParentForm.DataSources.UserDataSources.Item("BoType").ValueEx.Trim();
            string BoSerial = oParentForm.DataSources.UserDataSources.Item("BoSerial").ValueEx.Trim();
            string CardCode = oForm.DataSources.UserDataSources.Item("CardCode").ValueEx.Trim();
            string CardName = oForm.DataSources.UserDataSources.Item("CardName").ValueEx.Trim();
            #region 新增费用列表
            // With no records nothing is added and totals are not recomputed, but the window still
            // closes below.
            if (oRecordSet.RecordCount > 0)
            {
                // InOut "1" writes sales lines to mtx_0 and DT_Rece; any other value writes
                // purchase lines to mtx_1 and DT_Pay.
                string InOut = oParentForm.DataSources.UserDataSources.Item("InOut").Value.Trim();
                for (int intloop = 0; intloop < oRecordSet.RecordCount; intloop++)
                {
                    if (InOut == "1")
                    {
                        // Must run before the assignments below, because it replaces line with a
                        // new order line.
                        AddLine_MatrixBindDataTable(oParentForm, Cost.Bo.OrderType.SalesOrder, "DT_Rece", "mtx_0");
                        line.BoType = BoType;
                        line.BoEntry = int.Parse(BoEntry);
                        line.BoSerialNum = BoSerial;
                        line.CardCode = CardCode;
                        line.CardName = CardName;
                        line.ItemCode = oRecordSet.Fields.Item("U_ItemCode").Value;
                        line.CodeBars = oRecordSet.Fields.Item("U_CodeBars").Value;
                        line.ItemName = oRecordSet.Fields.Item("U_ItemName").Value;
                        line.UnitMeasure = oRecordSet.Fields.Item("U_Unit").Value;
                        SetQuantityByUnit(ref quantity, line.UnitMeasure, oBaseDataSource);
                        line.Quantity = quantity;
                        line.Currency = oRecordSet.Fields.Item("U_Currency").Value;
                        line.Price = oRecordSet.Fields.Item("U_Price").Value;
                        // The rate comes from the line's currency and the date GetBopATDDate
                        // returns for the business document. CostMoney is quantity × price and
                        // AmountRMB multiplies that by the rate: CBM quantity 2.5, price 100, rate
                        // 7 gives 250 and 1750.
                        decimal rate = Utils.GetRateByCurrency(oRecordSet.Fields.Item("U_Currency").Value, Utils.GetBopATDDate(BoEntry, BoType));
                        line.Rate = rate.ToString();
                        line.EnterDate = DateTime.Now.ToString("yyyy-MM-dd HH:mm");
                        line.Enterman = Utils.GetCurrentUser().Operator;

                        #region 绑定DataTable
                        // The DataTable offset is moved to the row whose Index matches the id from
                        // GetMatrixLineId. GetLineData then loads the last visible matrix row, and
                        // SetLineData below writes the updated values back to that row.
                        oDataTableReceive.Rows.Offset = this.GetDataTableOffset((SAPbouiCOM.DataTable)oDataTableReceive, (object)this.GetMatrixLineId((SAPbouiCOM.Matrix)oParentMatrixReceive));
                        oParentMatrixReceive.GetLineData(oParentMatrixReceive.VisualRowCount);
                        oDataTableReceive.SetValue("CardCode", oDataTableReceive.Rows.Offset, line.CardCode);
                        oDataTableReceive.SetValue("CardName", oDataTableReceive.Rows.Offset, line.CardName);
                        oDataTableReceive.SetValue("ItemCode", oDataTableReceive.Rows.Offset, line.ItemCode);
                        oDataTableReceive.SetValue("CodeBars", oDataTableReceive.Rows.Offset, line.CodeBars);
                        oDataTableReceive.SetValue("ItemName", oDataTableReceive.Rows.Offset, line.ItemName);
                        oDataTableReceive.SetValue("Currency", oDataTableReceive.Rows.Offset, line.Currency);
                        oDataTableReceive.SetValue("Price", oDataTableReceive.Rows.Offset, line.Price);
                        oDataTableReceive.SetValue("Rate", oDataTableReceive.Rows.Offset, rate.ToString());
                        oDataTableReceive.SetValue("Quantity", oDataTableReceive.Rows.Offset, quantity);
                        oDataTableReceive.SetValue("UnitMeasure", oDataTableReceive.Rows.Offset, line.UnitMeasure);
                        oDataTableReceive.SetValue("CostMoney", oDataTableReceive.Rows.Offset, (line.Quantity * line.Price));
                        oDataTableReceive.SetValue("AmountRMB", oDataTableReceive.Rows.Offset, (line.Quantity * line.Price * Convert.ToDouble(rate)));
                        #endregion
                        oParentMatrixReceive.SetLineData(oParentMatrixReceive.VisualRowCount);
                    }
                    else
                    {
                        // Payable lines take no customer code or name, neither on line nor in
                        // DT_Pay.
                        AddLine_MatrixBindDataTable(oParentForm, Cost.Bo.OrderType.Purchase, "DT_Pay", "mtx_1");
                        line.BoType = BoType;
                        line.BoEntry = int.Parse(BoEntry);
                        line.BoSerialNum = BoSerial;
                        line.ItemCode = oRecordSet.Fields.Item("U_ItemCode").Value;
                        line.ItemName = oRecordSet.Fields.Item("U_ItemName").Value;
                        line.UnitMeasure = oRecordSet.Fields.Item("U_Unit").Value;
                        SetQuantityByUnit(ref quantity, line.UnitMeasure, oBaseDataSource);
                        line.Quantity = quantity;
                        line.Currency = oRecordSet.Fields.Item("U_Currency").Value;
                        line.Price = oRecordSet.Fields.Item("U_Price").Value;
                        decimal rate = Utils.GetRateByCurrency(oRecordSet.Fields.Item("U_Currency").Value, Utils.GetBopATDDate(BoEntry, BoType));
                        line.Rate = rate.ToString();
                        line.EnterDate = DateTime.Now.ToString("yyyy-MM-dd HH:mm");
                        line.Enterman = Utils.GetCurrentUser().Operator;
                        #region 绑定DataTable
                        oDataTablePay.Rows.Offset = this.GetDataTableOffset((SAPbouiCOM.DataTable)oDataTablePay, (object)this.GetMatrixLineId((SAPbouiCOM.Matrix)oParentMatrixPay));
                        oParentMatrixPay.GetLineData(oParentMatrixPay.VisualRowCount);
                        oDataTablePay.SetValue("ItemCode", oDataTablePay.Rows.Offset, line.ItemCode);
                        oDataTablePay.SetValue("CodeBars", oDataTablePay.Rows.Offset, line.CodeBars);
                        oDataTablePay.SetValue("ItemName", oDataTablePay.Rows.Offset, line.ItemName);
                        oDataTablePay.SetValue("Currency", oDataTablePay.Rows.Offset, line.Currency);
                        oDataTablePay.SetValue("Price", oDataTablePay.Rows.Offset, line.Price);
                        oDataTablePay.SetValue("Rate", oDataTablePay.Rows.Offset, rate.ToString());
                        oDataTablePay.SetValue("Quantity", oDataTablePay.Rows.Offset, quantity);
                        oDataTablePay.SetValue("UnitMeasure", oDataTablePay.Rows.Offset, line.UnitMeasure);
                        oDataTablePay.SetValue("CostMoney", oDataTablePay.Rows.Offset, (line.Quantity * line.Price));
                        oDataTablePay.SetValue("AmountRMB", oDataTablePay.Rows.Offset, (line.Quantity * line.Price * Convert.ToDouble(rate)));
                        #endregion
                        oParentMatrixPay.SetLineData(oParentMatrixPay.VisualRowCount);
                    }
                    // Without MoveNext every pass would read the first record again.
                    oRecordSet.MoveNext();
                }

                // Totals are recomputed once, after all lines are in.
                B1Form_CreateCost.SumRMB(oParentForm);
                B1Form_CreateCost.CreditSumRMB(oParentForm);
                B1Form_CreateCost.DebitSumRMB(oParentForm);
                // An OK-mode parent is switched to update mode so the new lines count as pending
                // changes; other modes are left unchanged.
                if (oParentForm.Mode == SAPbouiCOM.BoFormMode.fm_OK_MODE)
                    oParentForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE;
            }

            #endregion 新增费用列表

            // The window closes whether or not any line was added.
            oForm.Close();

        }
        /// <summary>
        /// 获取DataTable的行号
        /// </summary>
        /// <param name="dt_Use"></param>
        /// <param name="LineId"></param>
        /// <returns></returns>
        private int GetDataTableOffset(SAPbouiCOM.DataTable dt_Use, object LineId)
        {
            // Scans every row and keeps the last one whose Index equals LineId. If none match, the
            // result is 0, so writes go to row 0. Example: Index values 1, 2, 3 and LineId 3 give
            // 2.
            int NR_Row = 0;
            for (int i = 0; i < dt_Use.Rows.Count; i++)
            {
                if (dt_Use.GetValue("Index", i).ToString() == LineId.ToString())
                    NR_Row = i;
            }
            return NR_Row;
        }
        /// <summary>
        /// 新增一行
        /// </summary>
        /// <param name="ordertyp"></param>
        /// <param name="Table"></param>
        /// <param name="MatrixUID"></param>
        private void AddLine_MatrixBindDataTable(SAPbouiCOM.Form oParentForm, Cost.Bo.OrderType ordertyp, string Table, string MatrixUID, bool isFirst = false)
        {
            // Table and MatrixUID must name a bound pair on the parent, such as DT_Rece with
            // mtx_0.
            SAPbouiCOM.DataTable dt_Use = oParentForm.DataSources.DataTables.Item(Table);
            SAPbouiCOM.Matrix oMatrix = oParentForm.Items.Item(MatrixUID).Specific;

            // The new order line is registered in the parent window's B1Form_CreateCost.B1Orders
            // before the matrix row exists. Its LineNum and DocEntry are copied into the table below.
            line = B1Form_CreateCost.B1Orders[oParentForm.UniqueID].Add(ordertyp);

            // The new Index is one more than the last row's Index. Matrix with 2 rows and last
            // Index 2: a row is added and gets Index 3. Empty matrix and empty table: one row is
            // added with Index 1. Empty matrix but a non-empty table: no row is added, and the
            // last row is set to Index 1.
            var index = 0;
            if (oMatrix.RowCount > 0)
            {
                index = dt_Use.GetValue("Index", dt_Use.Rows.Count - 1);
                dt_Use.Rows.Add(1);
            }

            if (dt_Use.Rows.Count <= 0)
            {
                dt_Use.Rows.Add(1);
            }

            // The offset points at the last row so the values below and SetLineData use it.
            dt_Use.Rows.Offset = dt_Use.Rows.Count - 1;

            dt_Use.SetValue("Index", dt_Use.Rows.Offset, (index + 1));
            dt_Use.SetValue("LineNum", dt_Use.Rows.Offset, line.LineNum);
            dt_Use.SetValue("DocEntry", dt_Use.Rows.Offset, line.DocEntry);
            // AddRow makes the new matrix row and SetLineData fills it from the data source at the
            // current offset.
            oMatrix.AddRow();
            oMatrix.SetLineData(oMatrix.RowCount);

        }
        /// <summary>
        /// 根据单位设置数量
        /// </summary>
        /// <param name="LineQuanitity"></param>
        /// <param name="Unit"></param>
        /// <param name="DBDS_OBNO"></param>
        private void SetQuantityByUnit(ref double LineQuanitity, string Unit, SAPbouiCOM.DBDataSource DBDS_OBNO)
        {
            #region 根据选择的单位设置数量

            // Units are compared case-insensitively. SHIPMENT and any unknown unit give 1; KG, PCS
            // and CBM read U_BillingWeight, U_Quantity and U_Volume from the OBNO offset row. For
            // example, "cbm" with U_Volume "12.5" gives 12.5.
            if (new string[] { "SHIPMENT" }.Contains(Unit.ToUpper()))
            {
                LineQuanitity = 1;
            }
            else if (Unit.ToUpper() == "KG")
            {
                LineQuanitity = Convert.ToDouble(DBDS_OBNO.GetValue("U_BillingWeight", DBDS_OBNO.Offset).Trim());
            }
            else if (Unit.ToUpper() == "PCS")
            {
                LineQuanitity = Convert.ToDouble(DBDS_OBNO.GetValue("U_Quantity", DBDS_OBNO.Offset).Trim());
            }
            else if (Unit.ToUpper() == "CBM")
            {
                LineQuanitity = Convert.ToDouble(DBDS_OBNO.GetValue("U_Volume", DBDS_OBNO.Offset).Trim());
            }
            else
            {
                LineQuanitity = 1;
            }
            #endregion
        }
    }
}
