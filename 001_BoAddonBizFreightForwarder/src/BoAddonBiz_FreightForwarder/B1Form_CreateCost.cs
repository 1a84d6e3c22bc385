/*
 * Runs a fee entry window that is opened from a business-operation window and shows that job's
 * receivable fees (mtx_0, bound to DT_Rece) and payable fees (mtx_1, bound to DT_Pay). On load,
 * InitializeForm finds the parent's header data source whose table name ends in "_OBNO". It copies
 * key fields into user data sources and locks controls according to the job's status and approval
 * flags. It then calls LoadFormData, which fills both grids from a stored procedure and loads the
 * rows into this window's OrderLines cache. Check, CheckFromDataTable and ReCheck stamp or clear
 * line approval and send each changed cell to the cache through FlushData. ApprovedFee and
 * ApprovedFee_Cancel write approval flags and status straight to the parent's table and mirror the
 * flags into the parent's data source.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using SAPBoAddon;
using MsgBox = System.Windows.Forms.MessageBox;
using System.Windows.Forms;
using BoAddonBiz_FreightForwarder.Resource;
using BoAddonBiz_FreightForwarder.Cost.Bo;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 费用录入窗口
    /// </summary>
    [BusinessBase.ControlB1Form(FormType = "PELVIVIO_FF_CreateCost", IsNew = true)]
    public partial class B1Form_CreateCost : B1Form
    {
        /// <summary>
        /// Maps a matrix column UID to the DataTable column it is bound to. MatrixColumns_DataBind
        /// fills it from the form XML, and when a column UID appears twice the first binding is
        /// kept.
        /// </summary>
        private Dictionary<string, string> Dic_ColField = new Dictionary<string, string>();

        /// <summary>
        /// The order lines of each open window of this screen, by its form UID; each load clears
        /// its window's lines.
        /// </summary>
        internal static Dictionary<string, OrderLines> B1Orders = new Dictionary<string, OrderLines>();

        /// <summary>
        /// The order lines of the current window.
        /// </summary>
        internal OrderLines B1Order
        {
            get
            {
                // The first access for a form UID creates an empty cache for it. Nothing in this
                // class removes an entry, so a cache for a given UID is reused the next time a
                // window with that UID opens.
                if (!B1Orders.ContainsKey(CurrentForm.UniqueID)) B1Orders[CurrentForm.UniqueID] = new OrderLines();
                return B1Orders[CurrentForm.UniqueID];
            }
        }

        /// <summary>
        /// 生成新的单号时存储当前箱型的数量<key:boxtype,value:boxtypecount>
        /// </summary>
        private Dictionary<string, double> Dic_BoxTypeQty;

        /// <summary>
        /// Holds the UID of the window that opened this one. It is set only when that window is one
        /// of the four business-operation screens.
        /// </summary>
        private string FormUID_BusinessOperation = string.Empty;      //记录是从哪个业务窗口传过来的

        /// <summary>
        /// Controls for the receivable side (buttons, the send and approve buttons, and the
        /// receivable matrix). They are disabled once the receivable fees are approved and
        /// re-enabled when that approval is cancelled.
        /// </summary>
        private string[] ItemGroups_Rece = new string[] { "67", "68", "DSend", "DApp", "mtx_0" };

        /// <summary>
        /// The payable-side counterpart of ItemGroups_Rece. ApprovedFee and ApprovedFee_Cancel use
        /// it in the same way when the payable buttons are pressed.
        /// </summary>
        private string[] ItemGroups_Pay = new string[] { "43", "44", "CSend", "CApp", "mtx_1" };

        #region 构造
        public B1Form_CreateCost() : base()
        {
            // The choose-from-list, item and form-data handlers are methods of this partial class.
            // They are wired here so that every instance of this window receives its own events.
            frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_CreateCost_frm_ChooseFormListEvent);
            frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_CreateCost_frm_ItemEvent);
            frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_CreateCost_frm_FormDataEvent);
        }
        #endregion

        #region 必录项检查
        /// <summary>
        /// 添加、更新前检查数据。必录项检查
        /// </summary>
        /// <returns></returns>
        protected override bool BeforeSaveCheckFormData()
        {
            // Always returns true, so adding or updating is never blocked by a required-field
            // check on this window.
            return true;
        }
        #endregion

        #region 设置窗口的编辑状态
        /// <summary>
        /// 设置窗口的编辑状态
        /// </summary>
        /// <param name="frmEditMode"></param>
        protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {
        }
        #endregion

        #region 类SAP B1基本属性设置
        /// <summary>
        /// 类SAP B1基本属性设置
        /// </summary>
        /// <param name="FormSetting"></param>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            // Must match the FormType in the ControlB1Form attribute on this class, so that the
            // same window type is registered and loaded.
            FormSetting.FormType = "PELVIVIO_FF_CreateCost";
            FormSetting.FormFileName = "PELVIVIO_FF_CreateCostForm.srf";
        }
        #endregion

        #region 窗口数据装载
        /// <summary>
        /// 窗口数据装载
        /// </summary>
        /// <param name="InitPar"></param>
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            #region 冻结窗口
            // Freezing stops the window from redrawing while the grids, combos and enabled states
            // change. The matching Freeze(false) at the end of the method releases it.
            CurrentForm.Freeze(true);
            #endregion

            #region 初始化
            //清除B1Orders缓存
            B1Order.Clear();
            //初始化matrix列
            MatrixColumns_DataBind("mtx_0");
            //初始化comboboox
            InitializeAllCombobox();
            #endregion

            //获取业务操作类型与业务操作单号
            if (InitPar.FatherFormUID.StartsWith("PELVIVIO_FF_BusinessOpera") || InitPar.FatherFormUID.StartsWith("PELVIVIO_SE_BusinessOpera") || InitPar.FatherFormUID.StartsWith("PELVIVIO_LN_BusinessOpera") || InitPar.FatherFormUID.StartsWith("PELVIVIO_OR_BusinessOpera"))
            {
                // A new dictionary is made on each load from a business-operation window, so box
                // counts from an earlier job do not carry over. When the window opens from any
                // other parent, this field stays null.
                Dic_BoxTypeQty = new Dictionary<string, double>();
                SBOApp.StatusBar.SetText("正在加载数据项，请稍后...", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Warning);
                //标记本次创建是从哪个窗口打开生成账单
                CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value = InitPar.FatherFormUID;
                //设置按钮【CheckBox】为进项
                CurrentForm.Items.Item("Radio_In").Click(SAPbouiCOM.BoCellClickType.ct_Regular);

                FormUID_BusinessOperation = InitPar.FatherFormUID;
                // The parent window is looked up by the UID passed in, so it must still be open
                // while this window loads.
                SAPbouiCOM.Form Frm_Parent = SBOApp.Forms.Item(InitPar.FatherFormUID);    //父窗口

                string BoType = string.Empty;
                string BoEntry = string.Empty;
                string BoSerial = string.Empty;

                // If the parent has several data sources ending in "_OBNO", the last one found
                // wins. If it has none, dbds_Hand stays null and the GetValue calls below throw a
                // NullReferenceException.
                SAPbouiCOM.DBDataSource dbds_Hand = null;

                //获取业务操作类型与业务操作单号、箱子类型、箱子数量、货品种类、
                foreach (SAPbouiCOM.DBDataSource dbds in Frm_Parent.DataSources.DBDataSources)
                {
                    if (dbds.TableName.EndsWith("_OBNO"))
                    {
                        dbds_Hand = dbds;
                    }
                }

                // In this block BoType holds the job status, BoEntry holds the receivable-approved
                // flag and BoSerial holds the payable-approved flag. Further down, the user data
                // sources of the same names hold the operation type, DocEntry and serial number
                // instead.
                BoType = dbds_Hand.GetValue("U_Status", dbds_Hand.Offset).Trim();
                BoEntry = dbds_Hand.GetValue("U_ReceApproved", dbds_Hand.Offset).Trim();
                BoSerial = dbds_Hand.GetValue("U_PayApproved", dbds_Hand.Offset).Trim();

                //判断单据状态以及该单据是否已批准过账单
                if (new string[] { "R", "C", "D" }.Contains(BoType))
                {
                    //且账单已确认
                    if (new string[] { "C", "D" }.Contains(BoType))
                    {
                        // Status C or D locks every entry control and also both cancel-approval
                        // buttons (DAppC, CAppC), so nothing on the window can change.
                        SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, new string[] { "57", "Radio_In", "Radio_Out", "67", "68", "43", "44", "1", "DSend", "DApp", "CSend", "CApp", "mtx_0", "mtx_1", "DAppC", "CAppC" }, false);
                    }
                    //账单仅建立
                    else
                    {
                        // Status R locks the same controls but leaves DAppC and CAppC enabled, so
                        // an approval can still be cancelled and the job reopened.
                        SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, new string[] { "57", "Radio_In", "Radio_Out", "67", "68", "43", "44", "1", "DSend", "DApp", "CSend", "CApp", "mtx_0", "mtx_1" }, false);
                    }
                }
                else
                {
                    // Status P keeps fee entry open but disables the approve and cancel-approval
                    // buttons on both sides.
                    if (BoType == "P")
                    {
                        SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, new string[] { "DApp", "CApp", "DAppC", "CAppC" }, false);
                    }

                    //判断单据的应收应付是否已经审核
                    if (BoEntry == "Y")
                        SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, ItemGroups_Rece, false);
                    else
                        SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "DAppC", false);

                    // On each side, a "Y" flag locks that side's control group. Any other value
                    // disables only that side's cancel button, because there is no approval to
                    // cancel. Example: ReceApproved "Y" and PayApproved "N" locks the receivable
                    // group and disables CAppC.
                    if (BoSerial == "Y")
                        SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, ItemGroups_Pay, false);
                    else
                        SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "CAppC", false);
                }

                //设置UserDataSource
                CurrentForm.DataSources.UserDataSources.Item("BPTable").ValueEx = dbds_Hand.TableName;

                ///如果是海运出口  跳转到集装箱去获取数据
                if (InitPar.FatherFormUID.StartsWith("PELVIVIO_SE_BusinessOpera") && dbds_Hand.GetValue("U_ContainerType", dbds_Hand.Offset).Trim() == "1")
                {
                    // For a sea-export parent whose U_ContainerType is "1", the job's container
                    // rows are counted into Dic_BoxTypeQty and their box types are added to the
                    // col_Unit choices.
                    GetSEBusinessOperationFCL(dbds_Hand.GetValue("DocEntry", dbds_Hand.Offset).Trim());
                }
                if (Dic_BoxTypeQty.ContainsKey("PCS"))
                {
                    Dic_BoxTypeQty["PCS"] = System.Convert.ToDouble(dbds_Hand.GetValue("U_Quantity", dbds_Hand.Offset).Trim());
                }
                else
                {
                    Dic_BoxTypeQty.Add("PCS", System.Convert.ToDouble(dbds_Hand.GetValue("U_Quantity", dbds_Hand.Offset).Trim()));
                }
                if (Dic_BoxTypeQty.ContainsKey("CBM"))
                {
                    Dic_BoxTypeQty["CBM"] = System.Convert.ToDouble(dbds_Hand.GetValue("U_Volume", dbds_Hand.Offset).Trim());
                }
                else
                {
                    Dic_BoxTypeQty.Add("CBM", System.Convert.ToDouble(dbds_Hand.GetValue("U_Volume", dbds_Hand.Offset).Trim()));
                }

                (CurrentForm.Items.Item("mtx_0").Specific as SAPbouiCOM.Matrix).Columns.Item("col_Unit").ValidValues.Add("", "");
                // The operation type letter comes from the parent UID prefix. For example, a UID
                // starting "PELVIVIO_SE_BusinessOpera" gives "S".
                string type = GetBoType(InitPar.FatherFormUID);//操作类型
                string entry = dbds_Hand.GetValue("DocEntry", dbds_Hand.Offset).Trim();
                string serial = dbds_Hand.GetValue("U_SerialNum", dbds_Hand.Offset).Trim();

                // BoType, BoEntry and BoSerial are the parameters LoadFormData passes to the fee
                // query. They must be set before LoadFormData runs.
                CurrentForm.DataSources.UserDataSources.Item("BoType").ValueEx = type;
                CurrentForm.DataSources.UserDataSources.Item("BoEntry").ValueEx = entry;
                CurrentForm.DataSources.UserDataSources.Item("BoSerial").ValueEx = serial;
                CurrentForm.DataSources.UserDataSources.Item("Remarks").ValueEx = dbds_Hand.GetValue("U_ref1", dbds_Hand.Offset).Trim();              //备注
                CurrentForm.DataSources.UserDataSources.Item("CardCode").ValueEx = dbds_Hand.GetValue("U_CardCode", dbds_Hand.Offset).Trim();              //经销商代码
                CurrentForm.DataSources.UserDataSources.Item("CardName").ValueEx = dbds_Hand.GetValue("U_CardName", dbds_Hand.Offset).Trim();              //经销商名称

                ///联系人
                CurrentForm.DataSources.UserDataSources.Item("CntctCode").ValueEx = dbds_Hand.GetValue("U_CntctCode", dbds_Hand.Offset).Trim();
                #region 账单日
                // The bill date defaults to the local date of the day the window opens, written as
                // eight digits in year, month, day order.
                CurrentForm.DataSources.UserDataSources.Item("DocDate").ValueEx = System.DateTime.Now.ToString("yyyyMMdd");              //账单日期
                #endregion
                CurrentForm.DataSources.UserDataSources.Item("EdPCode").Value = dbds_Hand.GetValue("U_EndDelegateCode", dbds_Hand.Offset).Trim();                //终端代理代码
                CurrentForm.DataSources.UserDataSources.Item("EdPName").Value = dbds_Hand.GetValue("U_EndDelegateName", dbds_Hand.Offset).Trim();              //终端代理名称


                //加载账单表格数据,加载应收应付格式
                LoadFormData();

                // 账单人民币合计计算.
                SumRMB(CurrentForm, null);
                // 应收人民币合计
                DebitSumRMB(CurrentForm, null);
                // 应付人民币合计
                CreditSumRMB(CurrentForm, null);

                SBOApp.StatusBar.SetText("数据项加载完成.", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success);
            }


            #region 解冻窗口
            // Skipped if an exception is thrown above, so an error during loading leaves the
            // window frozen.
            CurrentForm.Freeze(false);
            #endregion
        }
        #endregion

        #region 审核费用表格
        /// <summary>
        /// 审核费用表格
        /// </summary>
        /// <param name="FormUID">窗口唯一标识</param>
        /// <param name="ItemUID">需要操作对象</param>
        private void Check(string FormUID, string ItemUID)
        {
            // Approves every row of the given matrix that is not yet ticked in col_c. Rows that
            // are already ticked keep their original check time and checker. Row numbers in the
            // matrix are 1-based.
            SAPbouiCOM.Form form = SBOApp.Forms.Item(FormUID);
            SAPbouiCOM.Matrix matrix = form.Items.Item(ItemUID).Specific;
            SBOApp.SetStatusBarMessage("开始审核……", SAPbouiCOM.BoMessageTime.bmt_Short, false);
            for (int i = 1; i <= matrix.RowCount; i++)
            {
                SBOApp.SetStatusBarMessage("正在处理 " + matrix.RowCount.ToString() + " / " + i.ToString(), SAPbouiCOM.BoMessageTime.bmt_Short, false);
                if (!matrix.GetCellSpecific("col_c", i).Checked)
                {
                    matrix.GetCellSpecific("col_c", i).Checked = true;
                    // Stamps the check time to the minute, for example "yyyy-MM-dd HH:mm", and
                    // puts the current user's employee name in col_o16. If GetUserToEmployee
                    // returns null, the dynamic Name access throws.
                    matrix.GetCellSpecific("col_o15", i).Value = System.DateTime.Now.ToString("yyyy-MM-dd HH:mm");
                    matrix.GetCellSpecific("col_o16", i).Value = ((dynamic)Utils.GetUserToEmployee(SBOCompany, SBOCompany.UserSignature)).Name;

                    BoAddonBiz_FreightForwarder.Cost.Bo.OrderType ordertyp;
                    // mtx_0 holds receivable lines, stored in the cache as SalesOrder. Any other
                    // matrix is treated as Purchase.
                    if (ItemUID == "mtx_0")
                    {
                        ordertyp = BoAddonBiz_FreightForwarder.Cost.Bo.OrderType.SalesOrder;
                    }
                    else
                    {
                        ordertyp = BoAddonBiz_FreightForwarder.Cost.Bo.OrderType.Purchase;
                    }

                    // Each edited cell is pushed to the OrderLines cache separately. Without these
                    // calls the ticks and stamps would show on screen but not in the cached lines.
                    FlushData(ItemUID, "col_c", i, ordertyp);
                    FlushData(ItemUID, "col_o15", i, ordertyp);
                    FlushData(ItemUID, "col_o16", i, ordertyp);
                }
            }
            SBOApp.SetStatusBarMessage("审核完成！", SAPbouiCOM.BoMessageTime.bmt_Short, false);
        }
        #endregion

        #region Matrix数据源，审核费用表格
        /// <summary>
        /// Matrix数据源，审核费用表格
        /// </summary>
        /// <param name="FormUID"></param>
        /// <param name="ItemUID"></param>
        private void CheckFromDataTable(string FormUID, string ItemUID)
        {
            // Works on the DataTable behind the matrix instead of on its cells. mtx_0 uses DT_Rece
            // and any other UID uses DT_Pay.
            string tableUID = ItemUID == "mtx_0" ? "DT_Rece" : "DT_Pay";

            SAPbouiCOM.Form form = SBOApp.Forms.Item(FormUID);
            SAPbouiCOM.Matrix matrix = form.Items.Item(ItemUID).Specific;
            SAPbouiCOM.DataTable dt_Use = form.DataSources.DataTables.Item(tableUID);

            SBOApp.SetStatusBarMessage("审核中..", SAPbouiCOM.BoMessageTime.bmt_Short, false);
            // Copies edits still pending in the matrix into the DataTable first, so that IsCheck
            // and LineStatus below are read as the user last left them.
            matrix.FlushToDataSource();
            string bChk = string.Empty; //是否批准
            string bLineStatus = string.Empty;  // 退回标识
            OrderType ordertype = (ItemUID == "mtx_0") ? BoAddonBiz_FreightForwarder.Cost.Bo.OrderType.SalesOrder : BoAddonBiz_FreightForwarder.Cost.Bo.OrderType.Purchase;
            for (int idx = 0; idx < dt_Use.Rows.Count; idx++)
            {
                // This message counts rows from zero, against the matrix row count. The status bar
                // text set next shows the 1-based position against the DataTable row count.
                SBOApp.SetStatusBarMessage(" " + matrix.RowCount.ToString() + " / " + idx.ToString(), SAPbouiCOM.BoMessageTime.bmt_Short, false);

                SBOApp.StatusBar.SetText(string.Format("正在处理{0}/{1}", (idx + 1), dt_Use.Rows.Count), SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Warning);
                dt_Use.Rows.Offset = idx;
                bChk = dt_Use.GetValue("IsCheck", idx) + "";
                bLineStatus = dt_Use.GetValue("LineStatus", idx) + "";
                // A row is approved when IsCheck is "N" or empty and LineStatus is not "C". For
                // example, IsCheck "N" with LineStatus "O" is approved, while IsCheck "N" with
                // LineStatus "C" is left alone.
                if (bChk == "N" || string.IsNullOrEmpty(bChk))
                {
                    if (bLineStatus != "C")
                    {
                        dt_Use.SetValue("IsCheck", idx, "Y");
                        dt_Use.SetValue("CheckDate", idx, System.DateTime.Now.ToString("yyyy-MM-dd HH:mm"));
                        dt_Use.SetValue("Checker", idx, ((dynamic)Utils.GetUserToEmployee(SBOCompany, SBOCompany.UserSignature)).Name);
                        // DataTable rows are 0-based and matrix rows are 1-based, so row idx is
                        // written back to matrix line idx + 1. The FlushData calls use the same
                        // 1-based number.
                        matrix.SetLineData(idx + 1);
                        FlushData(ItemUID, "col_c", 1 + idx, ordertype);
                        FlushData(ItemUID, "col_o15", 1 + idx, ordertype);
                        FlushData(ItemUID, "col_o16", 1 + idx, ordertype);
                    }
                }
            }
            // 如果还未审核，学审核状态更新为修改状态  
            if (CurrentForm.Mode == SAPbouiCOM.BoFormMode.fm_OK_MODE)
            {
                // Changing from OK mode to update mode makes the window's save button write the
                // approvals. Windows already in add or update mode are left as they are.
                CurrentForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE;
            }

            SBOApp.StatusBar.SetText("已审核", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success);
        }
        #endregion

        #region 反审核费用表格
        /// <summary>
        /// 反审核费用表格
        /// </summary>
        /// <param name="FormUID"></param>
        /// <param name="ItemUID"></param>
        private void ReCheck(string FormUID, string ItemUID)
        {
            SAPbouiCOM.Form form = SBOApp.Forms.Item(FormUID);
            SAPbouiCOM.Matrix matrix = form.Items.Item(ItemUID).Specific;
            //检查是否有生成销售发票
            int index = matrix.GetNextSelectedRow(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder);
            // GetNextSelectedRow returns a non-positive value when no row is selected, and in that
            // case the method returns without any message.
            if (index <= 0)
            {
                return;
            }

            SBOApp.SetStatusBarMessage("取消审核……", SAPbouiCOM.BoMessageTime.bmt_Short, false);

            // Each pass handles the first selected row and then deselects it, so the loop ends
            // once no rows remain selected. Without the SelectRow(…, false, …) call further down,
            // the same row would be returned forever.
            while (index > 0)
            {
                SBOApp.SetStatusBarMessage("正在处理 " + matrix.RowCount.ToString() + " / " + index.ToString(), SAPbouiCOM.BoMessageTime.bmt_Short, false);

                if (matrix.GetCellSpecific("col_c", index).Checked)
                {
                    // A ticked row whose col_o14 is "C" stays approved and only a status message
                    // is shown. Rows that are not ticked are simply deselected.
                    if (matrix.GetCellSpecific("col_o14", index).Value == "C")
                    {
                        SBOApp.SetStatusBarMessage("第 " + index.ToString() + " 行数据已生成账单或已核销。所以不能取消审核", SAPbouiCOM.BoMessageTime.bmt_Short, false);
                    }
                    else
                    {
                        // Columns are indexed from 0 here. Only columns that are editable at
                        // matrix level are reopened for this row, so read-only columns stay
                        // locked.
                        for (int i = 0; i < matrix.Columns.Count; i++)
                        {
                            if (matrix.Columns.Item(i).Editable)
                            {
                                matrix.CommonSetting.SetCellEditable(index, i, true);
                            }
                        }
                        matrix.GetCellSpecific("col_c", index).Checked = false;
                        matrix.GetCellSpecific("col_o15", index).Value = "";
                        matrix.GetCellSpecific("col_o16", index).Value = "";
                        BoAddonBiz_FreightForwarder.Cost.Bo.OrderType ordertyp;
                        if (ItemUID == "mtx_0")
                        {
                            ordertyp = BoAddonBiz_FreightForwarder.Cost.Bo.OrderType.SalesOrder;
                        }
                        else
                        {
                            ordertyp = BoAddonBiz_FreightForwarder.Cost.Bo.OrderType.Purchase;
                        }

                        // These calls push the cleared tick and stamps to the cache under the same
                        // order type that Check used.
                        FlushData(ItemUID, "col_c", index, ordertyp);
                        FlushData(ItemUID, "col_o15", index, ordertyp);
                        FlushData(ItemUID, "col_o16", index, ordertyp);
                    }
                }

                matrix.SelectRow(index, false, false);
                index = matrix.GetNextSelectedRow(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder);
            }

            SBOApp.SetStatusBarMessage("完成！", SAPbouiCOM.BoMessageTime.bmt_Short, false);
        }
        #endregion

        #region 初始化combobox
        /// <summary>
        /// 初始化combobox
        /// </summary>
        private void InitializeAllCombobox()
        {
            // Both currency columns and the three header currency combos are filled from OCRN
            // using CurrCode as the value and CurrName as the description. The header combos also
            // receive "RMB" as an argument.
            SAPbobsCOM.Recordset oRcdSet = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_0").Specific, "col_19", "CurrCode", "CurrName", "OCRN", null, null, null);
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_1").Specific, "col_19", "CurrCode", "CurrName", "OCRN", null, null, null);
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("lr3"), "CurrCode", "CurrName", "OCRN", null, "RMB", null, true, true, true);
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("dlr3"), "CurrCode", "CurrName", "OCRN", null, "RMB", null, true, true, true);
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("clr3"), "CurrCode", "CurrName", "OCRN", null, "RMB", null, true, true, true);
        }
        #endregion

        #region 获取客户外文名称
        /// <summary>
        /// 获取客户外文名称
        /// </summary>
        /// <param name="CardCode"></param>
        /// <returns></returns>
        private string GetCardForeignName(string CardCode)
        {
            // Returns an empty string when no business partner matches.
            string CardForeignName = string.Empty;

            // Single quotes are doubled so the code can sit inside the N'' literal, and a null
            // code is searched as an empty string.
            string sql = string.Format("SELECT CardFName FROM [OCRD] WHERE CardCode=N'{0}' ", (CardCode ?? string.Empty).Replace("'", "''"));
            SAPbobsCOM.Recordset oRcdSet = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            oRcdSet.DoQuery(sql);
            if (oRcdSet.RecordCount > 0)
            {
                CardForeignName = oRcdSet.Fields.Item("CardFName").Value;
            }

            return CardForeignName;
        }
        #endregion

        #region 初始化矩阵列数据绑定
        /// <summary>
        /// 初始化矩阵列数据绑定
        /// </summary>
        /// <param name="MatrixUID"></param>
        private void MatrixColumns_DataBind(string MatrixUID)
        {
            // Binds each matrix column that declares a DataTable databind in the form XML to that
            // table and column. Columns without such a node are left unbound. This must run before
            // the matrix is loaded from its DataTable.
            SAPbouiCOM.Matrix m_Matrix = CurrentForm.Items.Item(MatrixUID).Specific;
            string sColID = string.Empty;
            string nDataTableUId = string.Empty;
            string nDataTableColumnUId = string.Empty;
            string commonelementXpath = string.Format("//item[@uid='{0}']", MatrixUID);
            string commoncolumnsXpath = "./specific/columns/action/column";
            // If the form XML has no item with this UID, oNode is null and the next line throws.
            System.Xml.XmlNode oNode = FormSetting.FormXmlDocument.SelectSingleNode(commonelementXpath);
            System.Xml.XmlNodeList oNodeList = oNode.SelectNodes(commoncolumnsXpath);
            System.Xml.XmlNode datasourceNode;
            foreach (System.Xml.XmlNode childNode in oNodeList)
            {
                sColID = childNode.Attributes["uid"].Value;
                datasourceNode = childNode.SelectSingleNode("./databind/DataTable");
                if (datasourceNode != null)
                {
                    nDataTableUId = datasourceNode.Attributes["UniqueId"].Value;
                    nDataTableColumnUId = datasourceNode.Attributes["ColumnUID"].Value;
                    m_Matrix.Columns.Item(sColID).DataBind.Bind(nDataTableUId, nDataTableColumnUId);
                    // A column UID that is already mapped keeps its first DataTable column. This
                    // stops Add from throwing on a second call for the same matrix.
                    if (!Dic_ColField.ContainsKey(sColID))
                    {
                        Dic_ColField.Add(sColID, nDataTableColumnUId);
                    }
                }
                datasourceNode = null;
            }
        }
        #endregion

        #region 加载窗口费用数据
        /// <summary>
        /// 加载窗口费用数据
        /// </summary>
        private void LoadFormData()
        {

            // This window's cache is cleared so lines from a previously opened job do not mix
            // with this one.
            B1Order.Clear();
            SAPbouiCOM.DataTable dt_Use = CurrentForm.DataSources.DataTables.Item("DT_Rece");
            string queryText = string.Empty;
            // The placeholders are operation type (N-quoted), DocEntry (unquoted, so it must be
            // numeric), serial number, and side ("S" or "P"). For example, "S", "15", "A1", "S"
            // gives Exec PELVIVIO_GetFeeLists N'S',15,'A1','S'.
            queryText = @"Exec PELVIVIO_GetFeeLists  N'{0}',{1},'{2}','{3}'";          //完成费用数据初始化

            string BoType = CurrentForm.DataSources.UserDataSources.Item("BoType").ValueEx.Trim();
            string BoEntry = CurrentForm.DataSources.UserDataSources.Item("BoEntry").ValueEx.Trim();
            string BoSerial = CurrentForm.DataSources.UserDataSources.Item("BoSerial").ValueEx.Trim();
            // The formatted text is passed directly and not stored, so queryText still holds the
            // template when it is formatted again for the payable side.
            dt_Use.ExecuteQuery(string.Format(queryText, BoType, BoEntry, BoSerial, "S"));

            //应收表格加载
            if (!string.IsNullOrEmpty(dt_Use.GetValue("CardCode", 0).Trim()))
            {
                // An empty CardCode in the first row is taken to mean the query returned no fees.
                // In that case nothing is added to the cache, but the grid is still reloaded.
                B1Order.LoadBoOrders(dt_Use, OrderType.SalesOrder);
            }
            SAPbouiCOM.Matrix objMatItem = ((SAPbouiCOM.Matrix)CurrentFormEx.Items.Item("mtx_0").Specific);      //应收表格对象
            // The matrix is cleared and then repopulated from its bound DataTable, which now holds
            // the query result.
            objMatItem.Clear();
            objMatItem.LoadFromDataSourceEx(false);             //重载应收表格

            //设置应收表格为只读
            Utils.SetMatrixRowEnable(SBOApp.Forms.ActiveForm, "mtx_0");
            // SetMatrixRowEnable is given the active form, not CurrentForm, so this relies on this
            // window being active while it loads.
            SetFeeMatrixRowDisable("mtx_0");


            //应付表格数据加载
            dt_Use = CurrentFormEx.DataSources.DataTables.Item("DT_Pay");
            // Here the template is formatted with "P" to fetch the payable fees into DT_Pay.
            queryText = string.Format(queryText, BoType, BoEntry, BoSerial, "P");
            dt_Use.ExecuteQuery(queryText);
            if (!string.IsNullOrEmpty(dt_Use.GetValue("CardCode", 0).Trim()))
            {
                B1Order.LoadBoOrders(dt_Use, OrderType.Purchase);
            }
            objMatItem = ((SAPbouiCOM.Matrix)CurrentFormEx.Items.Item("mtx_1").Specific);
            objMatItem.Clear();
            objMatItem.LoadFromDataSourceEx(false);
            //设置行为只读
            Utils.SetMatrixRowEnable(SBOApp.Forms.ActiveForm, "mtx_1");
            SetFeeMatrixRowDisable("mtx_1");
        }
        #endregion

        #region 更新B1Order的某一行数据值
        /// <summary>
        /// 更新B1Order的某一行数据值
        /// </summary>
        /// <param name="BoDocEntry"></param>
        /// <param name="LineNum"></param>
        /// <param name="Value"></param>
        /// <param name="FieldName"></param>
        /// <param name="ordertype"></param>
        public void ItemChanged(int BoDocEntry, int LineNum, object Value, string FieldName, BoAddonBiz_FreightForwarder.Cost.Bo.OrderType ordertype)
        {
            // A line added in this session is preferred. Otherwise the line loaded from the
            // database with that DocEntry and LineNum is used. If neither exists, oLine is null
            // and SetValue throws.
            BoAddonBiz_FreightForwarder.Cost.Bo.OrderLine oLine = null;
            oLine = B1Order.GetNewOrderLine(BoDocEntry, LineNum, ordertype);
            if (oLine == null)
            {
                oLine = B1Order.GetOrderLine(BoDocEntry, LineNum, ordertype);
            }
            System.Reflection.PropertyInfo p = null;
            // FieldName must be the exact name of a public OrderLine property. Otherwise p is null
            // and the next line throws a NullReferenceException.
            p = typeof(BoAddonBiz_FreightForwarder.Cost.Bo.OrderLine).GetProperty(FieldName);
            // Value is converted to the property's type. For example, "12.5" on a decimal property
            // stores 12.5, while "12.5" on an int property makes Convert.ToInt32 throw a
            // FormatException.
            if (p.PropertyType == typeof(string))
            {
                p.SetValue(oLine, Value.ToString(), null);
            }
            else if (p.PropertyType == typeof(int))
            {
                p.SetValue(oLine, Convert.ToInt32(Value), null);
            }
            else if (p.PropertyType == typeof(DateTime) || p.PropertyType == typeof(DateTime?))
            {
                // Nullable dates are filled through Convert.ToDateTime too, so an empty string
                // throws instead of clearing the date.
                p.SetValue(oLine, Convert.ToDateTime(Value), null);
            }
            else if (p.PropertyType == typeof(decimal))
            {
                p.SetValue(oLine, Convert.ToDecimal(Value), null);
            }
            else if (p.PropertyType == typeof(double))
            {
                p.SetValue(oLine, Convert.ToDouble(Value), null);
            }
            else
            {
                // For any other property type, Value must already be of that type, or SetValue
                // throws an ArgumentException.
                p.SetValue(oLine, Value, null);
            }
        }
        #endregion

        #region 获取表格当前行的偏移量
        /// <summary>
        /// 获取表格当前行的偏移量
        /// </summary>
        /// <param name="dt_Use"></param>
        /// <param name="LineId"></param>
        private int GetDataTableOffset(SAPbouiCOM.DataTable dt_Use, object LineId)
        {
            // Returns the 0-based row whose Index column matches LineId, compared as strings. If
            // several rows match, the last one wins. If none match, the result is 0, which looks
            // the same as a match on the first row. Example: Index values 1, 2, 3 with LineId 2
            // give 1.
            int Offset = 0;
            for (int i = 0; i < dt_Use.Rows.Count; i++)
            {
                if (dt_Use.GetValue("Index", i).ToString() == LineId.ToString())
                {
                    Offset = i;
                }
            }
            return Offset;
        }
        #endregion

        #region 根据费用类别 添加新行
        /// <summary>
        /// 根据费用类别 添加新行
        /// </summary>
        /// <param name="ordertyp"></param>
        /// <param name="Table"></param>
        /// <param name="MatrixUID"></param>
        private void AddNewLine(BoAddonBiz_FreightForwarder.Cost.Bo.OrderType ordertyp, string Table, string MatrixUID, bool isFirst = false)
        {
            SAPbouiCOM.DataTable dt_Use = CurrentForm.DataSources.DataTables.Item(Table);
            SAPbouiCOM.Matrix matrix = CurrentForm.Items.Item(MatrixUID).Specific;

            // 创建一新行
            BoAddonBiz_FreightForwarder.Cost.Bo.OrderLine objLine = B1Order.Add(ordertyp);     //实体行

            // B1Order.Add creates the cache line first, so its LineNum and DocEntry can be written
            // into the new row. ItemChanged later finds the line by those two keys.
            int IndexLine = 0;
            // When the matrix has rows, the new Index is the last row's Index plus one (for
            // example, 5 becomes 6) and a row is appended. An empty table gets one row with Index
            // 1. If the matrix is empty but the table already has rows, no row is added and the
            // last row is reused with Index 1.
            if (matrix.RowCount > 0)
            {
                IndexLine = dt_Use.GetValue("Index", dt_Use.Rows.Count - 1);
                dt_Use.Rows.Add(1);
            }
            if (dt_Use.Rows.Count <= 0)
            {
                dt_Use.Rows.Add(1);
            }
            dt_Use.Rows.Offset = dt_Use.Rows.Count - 1;
            dt_Use.SetValue("Index", dt_Use.Rows.Offset, IndexLine + 1);
            dt_Use.SetValue("LineNum", dt_Use.Rows.Offset, objLine.LineNum);
            dt_Use.SetValue("DocEntry", dt_Use.Rows.Offset, objLine.DocEntry);
            // AddRow at position -1 appends to the end of the matrix. SetLineData then copies the
            // DataTable's current offset row into that last matrix line.
            matrix.AddRow(1, -1);
            matrix.SetLineData(matrix.RowCount);
        }
        #endregion

        #region 海运出口整柜
        /// <summary>
        /// 海运出口整柜
        /// </summary>
        /// <param name="BoEntry"></param>
        private void GetSEBusinessOperationFCL(string BoEntry)
        {
            SAPbouiCOM.Matrix m_Matrix = CurrentForm.Items.Item("mtx_0").Specific;

            #region 获取当前业务操作单的警柜内容
            SAPbobsCOM.Recordset m_RecordSet = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            // BoEntry is placed straight into the query as a number. Container rows with a null or
            // empty U_BoxType are left out.
            string sqlBoxType = string.Format(@"SELECT U_BoxType FROM [@PELVIVIO_SE_BNO6]  WHERE DocEntry={0}  AND  ISNULL(U_BoxType,N'')<>N''  ", BoEntry);
            m_RecordSet.DoQuery(sqlBoxType);
            string BoxTypeName = string.Empty;
            while (!m_RecordSet.EoF)
            {
                BoxTypeName = m_RecordSet.Fields.Item("U_BoxType").Value.ToString();//BoxTypeName
                bool isExit = false;
                // The whole valid-value list is scanned so that each box type is added to col_Unit
                // only once.
                foreach (SAPbouiCOM.ValidValue temp in m_Matrix.Columns.Item("col_Unit").ValidValues)
                {
                    if (temp.Value == BoxTypeName)
                    {
                        isExit = true;
                    }
                }
                if (isExit == false)
                {
                    m_Matrix.Columns.Item("col_Unit").ValidValues.Add(BoxTypeName, BoxTypeName);
                }
                // Each container row counts as one box. For example, rows 40HQ, 40HQ, 20GP give
                // 40HQ = 2 and 20GP = 1 on top of the PCS and CBM entries.
                if (Dic_BoxTypeQty.ContainsKey(BoxTypeName))
                {
                    Dic_BoxTypeQty[BoxTypeName] = Dic_BoxTypeQty[BoxTypeName] + 1;
                }
                else
                {
                    Dic_BoxTypeQty.Add(BoxTypeName, 1);
                }
                if (!m_RecordSet.EoF)
                {
                    m_RecordSet.MoveNext();
                }
            }
            #endregion

        }
        #endregion

        /// <summary>
        /// Finds the fees still waiting for approval on one side and, if there are any, opens the
        /// message window to send a request.
        /// </summary>
        private void SendMessage(string ItemUID)
        {
            SAPbouiCOM.Form form = CurrentForm;

            string tableUID = form.DataSources.UserDataSources.Item("BPTable").ValueEx;
            // DSend reads the receivable table, and any other button reads the payable table.
            SAPbouiCOM.DataTable dt = ItemUID == "DSend" ? form.DataSources.DataTables.Item("DT_Rece") : form.DataSources.DataTables.Item("DT_Pay");

            //查找未批准的费用行所属同一业务操作
            int tmp_entry = 0;
            List<int> lst_bos = new List<int>();

            for (int idx = 0; idx < dt.Rows.Count; idx++)
            {
                // Only rows with LineStatus "O" count. Their DocEntry values are collected without
                // repeats, but the list is used only to test whether any such row exists.
                if (dt.GetValue("LineStatus", idx) == "O")
                {
                    tmp_entry = dt.GetValue("DocEntry", idx);
                    if (!lst_bos.Contains(tmp_entry))
                    {
                        lst_bos.Add(tmp_entry);
                    }
                }
            }

            if (lst_bos.Count == 0)
            {
                SBOApp.StatusBar.SetText("暂无需要审核的费用项...", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Warning);
                return;
            }

            //该业务操作所属的操作就是登录用户
            string sql = string.Empty;
            // Lists employees in the current user's department whose position name matches the
            // literal in the query. Each result carries their user code, name and job title. The
            // query is handed to the message window and not run here.
            sql = string.Format(@"SELECT T3.USERID,T1.empId,T4.USER_CODE,T1.Firstname + T1.LastName ChnName,T1.JobTitle EngName FROM OHEM T0
                                                    INNER JOIN OHEM T1 ON T0.Dept = T1.Dept
                                                    INNER JOIN OHPS T2 ON T1.Position = T2.PosID 
                                                    INNER JOIN OUSR T3 ON T0.UserID = T3.UserID
                                                    INNER JOIN OUSR T4 ON T1.UserID = T4.UserID
                                                Where T2.Name = '客服' And T3.UserID = {0}", SBOCompany.UserSignature);

            string fUID = SBOApp.Forms.ActiveForm.UniqueID;
            B1FormInitializePar compar = new B1FormInitializePar();
            compar.CallType = B1FormCallType.ct_FormItemCall;
            compar.FatherFormUID = fUID;
            // The KeyValue carries a fixed tag and the button UID, separated by ";", so the
            // message window can tell which side is being sent.
            compar.KeyValue = "FeeApparel;" + ItemUID;
            compar.parObject = sql;

            ShowForm("PELVIVIO_FF_Message", compar);
        }

        //费用批准审核
        private void ApprovedFee(string ItemUID)
        {
            string uFlag1 = string.Empty;
            string uFlag2 = string.Empty;
            string title = string.Empty;
            string tableName = CurrentForm.DataSources.UserDataSources.Item("BPTable").ValueEx;
            SAPbouiCOM.Form bForm_BO = SBOApp.Forms.Item(CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value);      //父窗口
            SAPbouiCOM.DBDataSource dbDS_Hand_BO = bForm_BO.DataSources.DBDataSources.Item(tableName);
            string[] items;
            // Status R is the value the job moves to once both sides are approved.
            string status = "R";
            // DApp approves receivables. Any other button approves payables, with the two flag
            // names swapped.
            if (ItemUID == "DApp")
            {
                uFlag1 = "U_ReceApproved";
                uFlag2 = "U_PayApproved";
                title = "应收";
                items = ItemGroups_Rece;
            }
            else
            {
                uFlag1 = "U_PayApproved";
                uFlag2 = "U_ReceApproved";
                title = "应付";
                items = ItemGroups_Pay;
            }

            string bonEntry = CurrentForm.DataSources.UserDataSources.Item("BoEntry").ValueEx;
            string boSerial = CurrentForm.DataSources.UserDataSources.Item("BoSerial").ValueEx;


            // Sets this side's flag to 'Y'. If the other side is already 'Y' and U_Status is 'A',
            // the job moves to 'R'. For example, pressing DApp when PayApproved is 'Y' and status
            // is 'A' sets ReceApproved 'Y' and status 'R'.
            string sql = string.Format(
                  @"UPDATE [{1}] SET {2}=N'Y' WHERE DocEntry={0} 
                    IF EXISTS(SELECT 1 FROM [{1}] WHERE DocEntry={0} AND {3}=N'Y'  AND  U_Status=N'A')
                    UPDATE [{1}] SET U_Status=N'{4}' WHERE DocEntry={0}  AND  U_Status=N'A' ", bonEntry, tableName, uFlag1, uFlag2, status);

            SAPbobsCOM.Recordset oRcdSet = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            // Button 1 is the first button, "确定". Choosing the other button leaves the database
            // and the window unchanged.
            if (SBOApp.MessageBox(string.Format("批准后[{0}费用]不可编辑，是否确定审核？", title), 2, "确定", "取消") == 1)
            {
                oRcdSet.DoQuery(sql);
                SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, items, false);

                // The new flag is mirrored into the parent's data source, and that side's controls
                // here are locked. FindForm is called on the parent only when both flags are now
                // 'Y'.
                dbDS_Hand_BO.SetValue(uFlag1, dbDS_Hand_BO.Offset, "Y");
                if (dbDS_Hand_BO.GetValue(uFlag2, dbDS_Hand_BO.Offset).Trim() == "Y")
                {
                    Utils.FindForm(bForm_BO, bonEntry);
                }
            }
        }
        private void ApprovedFee_Cancel(string ItemUID)
        {
            string uFlag1 = string.Empty;
            string uFlag2 = string.Empty;
            string tableName = CurrentForm.DataSources.UserDataSources.Item("BPTable").ValueEx;

            SAPbouiCOM.Form bForm_BO = SBOApp.Forms.Item(CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value);      //父窗口
            SAPbouiCOM.DBDataSource dbDS_Hand_BO = bForm_BO.DataSources.DBDataSources.Item(tableName);
            string[] items;

            // Status A is written back when the job leaves R because neither side is approved any
            // longer.
            string status = "A";       //将业务单状态重置为退回可编辑状态
            if (ItemUID == "DAppC")
            {
                uFlag1 = "U_ReceApproved";
                uFlag2 = "U_PayApproved";
                items = ItemGroups_Rece;
            }
            else
            {
                uFlag1 = "U_PayApproved";
                uFlag2 = "U_ReceApproved";
                items = ItemGroups_Pay;
            }

            // Cancelling is refused only when the parent's cached flag is exactly "N". An empty
            // flag passes this check.
            if (dbDS_Hand_BO.GetValue(uFlag1, dbDS_Hand_BO.Offset).Trim() == "N")
            {
                SBOApp.StatusBar.SetText("未执行审核操作，取消审核失败.", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error);
                return;
            }
            SAPbobsCOM.Recordset oRcdSet = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);

            string bonEntry = CurrentForm.DataSources.UserDataSources.Item("BoEntry").ValueEx;
            string boSerial = CurrentForm.DataSources.UserDataSources.Item("BoSerial").ValueEx;
            // Only jobs with status P, A or R can have an approval cancelled. For any other
            // status, an Exception is thrown to the caller.
            oRcdSet.DoQuery(string.Format(" SELECT 1 FROM [{0}] WHERE DocEntry={1} AND U_Status IN (N'P',N'A',N'R') ", tableName, bonEntry));
            if (oRcdSet.RecordCount < 1)
            {
                throw new Exception("业务单已结算或已作废，不可取消费用审核");
            }

            // Sets this side's flag to 'N'. If the other side is also 'N' and the status is 'R',
            // the status goes back to 'A'. For example, cancelling DAppC while PayApproved is
            // still 'Y' leaves the status at 'R'.
            string sql = string.Format(
                 @"UPDATE [{1}] SET {2}=N'N' WHERE DocEntry={0} 
                    IF EXISTS(SELECT 1 FROM [{1}] WHERE DocEntry={0} AND {3}=N'N'  AND  U_Status=N'R')
                    UPDATE [{1}] SET U_Status=N'{4}' WHERE DocEntry={0} AND  U_Status=N'R' ", bonEntry, tableName, uFlag1, uFlag2, status);
            oRcdSet.DoQuery(sql);
            // Reopens this side's controls and button "1", which InitializeForm disables for
            // status R.
            SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, items, true);

            SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "1", true);
            dbDS_Hand_BO.SetValue(uFlag1, dbDS_Hand_BO.Offset, "N");
            // The parent's cached U_Status is read here, and this method does not update it. So
            // the check uses the status as it was before the update above.
            if (dbDS_Hand_BO.GetValue(uFlag2, dbDS_Hand_BO.Offset).Trim() == "N" && dbDS_Hand_BO.GetValue("U_Status", dbDS_Hand_BO.Offset).Trim() == "R")
            {
                Utils.FindForm(bForm_BO, bonEntry);
            }
            SBOApp.StatusBar.SetText("取消审核完成.", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success);
        }
        /// <summary>
        /// Maps a parent UID prefix to a one-letter operation type, for example
        /// "PELVIVIO_LN_BusinessOpera…" to "L". An unknown prefix gives an empty string. The
        /// prefixes are distinct, so at most one of the checks matches.
        /// </summary>
        private string GetBoType(string ObjectCode)
        {
            string type = string.Empty;
            if (ObjectCode.StartsWith("PELVIVIO_FF_BusinessOpera"))
            {
                type = "A";
            }
            if (ObjectCode.StartsWith("PELVIVIO_SE_BusinessOpera"))
            {
                type = "S";
            }
            if (ObjectCode.StartsWith("PELVIVIO_LN_BusinessOpera"))
            {
                type = "L";
            }
            if (ObjectCode.StartsWith("PELVIVIO_OR_BusinessOpera"))
            {
                type = "O";
            }
            return type;
        }


        /// <summary>
        /// 往费用行区域添加新行
        /// </summary>
        /// <param name="oParentForm"></param>
        /// <param name="ordertyp"></param>
        /// <param name="Table"></param>
        /// <param name="MatrixUID"></param>
        private BoAddonBiz_FreightForwarder.Cost.Bo.OrderLine AddLine_MatrixBindDataTable(SAPbouiCOM.Form oParentForm, OrderType ordertyp, string Table, string MatrixUID, bool isFirst = false)
        {
            // Works like AddNewLine, but acts on the given form's table and matrix and returns the
            // new cache line so the caller can fill it. The line still goes into the cache of
            // CurrentForm, because B1Order is keyed by that form's UID.
            SAPbouiCOM.DataTable dt_Use = oParentForm.DataSources.DataTables.Item(Table);
            SAPbouiCOM.Matrix matrix = oParentForm.Items.Item(MatrixUID).Specific;

            int IndexLine = 0;

            // 创建一新行
            BoAddonBiz_FreightForwarder.Cost.Bo.OrderLine objLine = B1Order.Add(ordertyp);
            if (matrix.RowCount > 0)
            {
                IndexLine = dt_Use.GetValue("Index", dt_Use.Rows.Count - 1);
                dt_Use.Rows.Add(1);
            }
            if (dt_Use.Rows.Count <= 0)
            {
                dt_Use.Rows.Add(1);
            }
            dt_Use.Rows.Offset = dt_Use.Rows.Count - 1;
            dt_Use.SetValue("Index", dt_Use.Rows.Offset, IndexLine + 1);
            dt_Use.SetValue("LineNum", dt_Use.Rows.Offset, objLine.LineNum);
            dt_Use.SetValue("DocEntry", dt_Use.Rows.Offset, objLine.DocEntry);
            matrix.AddRow(1, -1);
            matrix.SetLineData(matrix.RowCount);
            return objLine;
        }
    }
}
