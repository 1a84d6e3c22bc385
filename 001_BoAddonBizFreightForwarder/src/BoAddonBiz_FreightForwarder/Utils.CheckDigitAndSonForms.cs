/*
 * Helpers for a SAP Business One UI add-on: a container check-digit calculation, a locked read of
 * the next key from ONNM, a list form that opens, tracks and deletes child "son" forms, and a
 * filter for an address choose-from-list. The list-form helpers share the list form's "Grid"
 * (columns DocEntry and FormUID) and its user data sources SonType, BNOEntry and SonTable.
 * ShowSonForm and AddSonForm pass the delegate a "listFormUID;orderKey;entry" string.
 * UpdateListFormGrid lets a caller record a son form's UID against its entry so later calls can
 * find and reuse that open form.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using SAPbouiCOM;

namespace BoAddonBiz_FreightForwarder
{
    internal partial class Utils
    {

        public static string GetCheckDigit(string OwnerCode, string RegistrationCode)
        {
            // Only a 4-character owner code and a 6-digit registration code are scored; any other
            // shape returns an empty string rather than throwing.
            if (Regex.IsMatch(OwnerCode, @"^[\w]{4}$") && Regex.IsMatch(RegistrationCode, @"^[\d]{6}$"))
            {
                // Each character is mapped through the lookup string to its value, weighted by 2^i
                // (position 0 has weight 1, position 9 has weight 512), and the weighted sum is
                // taken mod 11. The pattern only matches a value followed by "/", so every
                // entry in the string, the last included, ends with "/".
                double sum = (OwnerCode + RegistrationCode).ToCharArray().Select((x, i) => Convert.ToInt32(new Regex(string.Format("(?<={0}=)\\d+(?=/)", x.ToString().ToUpper()), RegexOptions.None).Match("0=0/1=1/2=2/3=3/4=4/5=5/6=6/7=7/8=8/9=9/A=10/B=12/C=13/D=14/E=15/F=16/G=17/H=18/I=19/J=20/K=21/L=23/M=24/N=25/O=26/P=27/Q=28/R=29/S=30/T=31/U=32/V=34/W=35/X=36/Y=37/Z=38/").Value) * Math.Pow(2, i + 1 - 1)).Aggregate((i, j) => i + j) % 11;
                // A remainder of 10 is reported as "0", so the result is always a single
                // character, e.g. sum mod 11 = 10 gives "0" and 7 gives "7".
                return (Convert.ToInt32(sum) == 10 ? 0 : sum).ToString();
            }
            else
            {
                return "";
            }
        }

        internal static string GetNextEntry(string objectType)
        {
            // Single quotes in the object type are doubled before it is placed in the SQL literal,
            // and a null type becomes an empty string. UPDLOCK keeps the row under an update lock
            // for the rest of the surrounding SQL Server transaction.
            string oSql = string.Format(@"select AutoKey,DfltSeries from ONNM WITH(UPDLOCK) where ObjectCode = '{0}'", (objectType ?? "").Replace("'", "''"));
            oRst.DoQuery(oSql);

            // Only the AutoKey column of the current row of the shared recordset is returned;
            // DfltSeries is selected but not read here.
            return oRst.Fields.Item("AutoKey").Value.ToString();
        }

        internal static void ShowSonForm(Application SBOApp, string listFormUID, int index, ShowFormDelegate showForm)
        {
            Form listForm = GetForm(SBOApp, listFormUID);
            if (listForm != null)
            {
                Grid listGrid = listForm.Items.Item("Grid").Specific as Grid;
                // Guards the row index: with 3 rows, indexes 0 to 2 pass and 3 is skipped
                // silently.
                if (index + 1 <= listGrid.Rows.Count)
                {
                    string listSonEntry = listGrid.DataTable.GetValue("DocEntry", index).ToString().Trim();
                    string listSonFormUID = listGrid.DataTable.GetValue("FormUID", index).ToString().Trim();

                    Form sonForm = GetForm(SBOApp, listSonFormUID);
                    // If the son form recorded for this row is still open it is just shown again,
                    // so the same document is not opened twice.
                    if (sonForm != null)
                        sonForm.Visible = true;
                    else
                    {
                        string sonType = listForm.DataSources.UserDataSources.Item("SonType").Value.Trim();
                        string orderKey = listForm.DataSources.UserDataSources.Item("BNOEntry").Value.Trim();
                        // The third segment carries the selected row's DocEntry, telling the
                        // delegate which existing document to load.
                        string para = string.Format("{0};{1};{2}", listFormUID, orderKey, listSonEntry);

                        showForm(sonType, para);
                    }
                }
            }
            else
                SBOApp.SetStatusBarMessage("列表窗体已经关闭，请双击重新打开", BoMessageTime.bmt_Short, false);
        }
        internal static void AddSonForm(Application SBOApp, string listFormUID, ShowFormDelegate showForm)
        {
            Form listForm = GetForm(SBOApp, listFormUID);
            if (listForm != null)
            {
                var listGrid = listForm.Items.Item("Grid").Specific;

                string sonType = listForm.DataSources.UserDataSources.Item("SonType").Value.Trim();
                string orderKey = listForm.DataSources.UserDataSources.Item("BNOEntry").Value.Trim();
                string tbName = listForm.DataSources.UserDataSources.Item("SonTable").Value.Trim().Split('/')[0];
                // The third segment is left empty, in contrast to ShowSonForm, so the delegate
                // gets no existing entry to load.
                string para = string.Format("{0};{1};{2}", listForm.UniqueID, orderKey, "");

                showForm(sonType, para);
            }
            else
                SBOApp.SetStatusBarMessage("列表窗体已经关闭，请双击重新打开", BoMessageTime.bmt_Short, false);
        }
        internal static void UpdateListFormGrid(Application SBOApp, string listFormUID, string sonFormUID, string sonEntry)
        {
            Form listForm = GetForm(SBOApp, listFormUID);
            if (listForm != null)
            {
                var listGrid = listForm.Items.Item("Grid").Specific as Grid;

                for (int i = 0; i < listGrid.DataTable.Rows.Count; i++)
                {
                    // An entry already listed only gets its FormUID refreshed, and the method
                    // returns without adding a row.
                    if (listGrid.DataTable.GetValue("DocEntry", i).ToString() == sonEntry)
                    {
                        listGrid.DataTable.SetValue("FormUID", i, sonFormUID);
                        return;
                    }
                }

                //存在第一行空白行的问题,删掉
                if (listGrid.DataTable.Rows.Count > 0 && listGrid.DataTable.GetValue("DocEntry", 0).ToString() == "0")
                    listGrid.DataTable.Rows.Remove(0);

                //新增行
                listGrid.DataTable.Rows.Add(1);

                //行赋值
                listGrid.DataTable.SetValue("DocEntry", listGrid.DataTable.Rows.Count - 1, sonEntry);
                // The new row is the last one, so both values are written at index Rows.Count - 1.
                listGrid.DataTable.SetValue("FormUID", listGrid.DataTable.Rows.Count - 1, sonFormUID);

            }
            else
                SBOApp.SetStatusBarMessage("列表窗体已经关闭，请双击重新打开", BoMessageTime.bmt_Short, false);
        }
        internal static void DeleteSonForm(Application SBOApp, string listFormUID)
        {
            Form listForm = GetForm(SBOApp, listFormUID);
            if (listForm != null)
            {
                Grid listGrid = listForm.Items.Item("Grid").Specific as Grid;
                for (int i = 0; i < listGrid.Rows.Count; i++)
                {
                    // Every selected row gets its own confirmation prompt and is handled
                    // separately.
                    if (listGrid.Rows.IsSelected(i))
                    {
                        //提示
                        int msg = SBOApp.MessageBox("数据删除后不可恢复，确认删除该条数据？", 2, "确定", "取消", "");
                        // MessageBox returns 1 for the first button ("确定"); any other answer
                        // leaves the row untouched.
                        if (msg == 1)
                        {
                            string sonType = listForm.DataSources.UserDataSources.Item("SonType").Value.Trim();
                            string orderKey = listForm.DataSources.UserDataSources.Item("BNOEntry").Value.Trim();
                            string[] tbNames = listForm.DataSources.UserDataSources.Item("SonTable").Value.Trim().Split('/');
                            string listSonEntry = listGrid.DataTable.GetValue("DocEntry", i).ToString().Trim();
                            int sonDocEntry;
                            // If the entry text is not an integer, sonDocEntry stays 0 and the
                            // updates below target DocEntry 0.
                            int.TryParse(listSonEntry, out sonDocEntry);

                            //删除前先清空绑定关系
                            for (int r = tbNames.Length - 1; r >= 0; r--)
                            {
                                // Each table named in SonTable (split on "/") has U_BaseEntry
                                // cleared for this DocEntry, last table first; a "]" in a name is
                                // doubled so it stays inside the bracketed identifier.
                                string soSql = string.Format("update [{0}] set U_BaseEntry = null where DocEntry={1}", tbNames[r].Replace("]", "]]"), sonDocEntry);
                                oRst.DoQuery(soSql);
                            }

                            //若含有打开的窗体，激活按钮
                            string sonFormUID = listGrid.DataTable.GetValue("FormUID", i);
                            Form sonForm = GetForm(SBOApp, sonFormUID);
                            if (sonForm != null)
                            {
                                // Item "2" is made visible before it is clicked so the click can
                                // close the open son form.
                                sonForm.Items.Item("2").Visible = true;
                                sonForm.Items.Item("2").Click(BoCellClickType.ct_Regular);  //关闭窗体
                            }

                            //删除本行
                            listGrid.DataTable.Rows.Remove(i);
                            SBOApp.StatusBar.SetText(string.Format("删除成功！"), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success);
                        }
                    }
                }
            }
            else
                SBOApp.SetStatusBarMessage("列表窗体已经关闭，请双击重新打开", BoMessageTime.bmt_Short, false);

        }


        /// <summary>
        /// Writes the given text into the EditText with the given UID, "13" by default; the default
        /// text is a placeholder value, not an empty string.
        /// </summary>
        internal static void SetRemarkByItem(SAPbouiCOM.Form CurrentForm, string ItemUID_Remark = "13", string strRemarkVal = "此处不能赋空字符，别着急，随便赋值也没问题，后面会给覆盖掉的~")
        {
            var oEditText = (CurrentForm.Items.Item(ItemUID_Remark).Specific as SAPbouiCOM.EditText);
            oEditText.Value = strRemarkVal;
        }


        /// <summary>
        /// 设置cfl的筛选条件_公司的 地址类型 的联动筛选
        /// </summary>
        public static void ChooseFromListAddress_Filter(SAPbouiCOM.Form CurrentForm,
            ref SAPbouiCOM.ChooseFromList cfl, string CurrentTableName, string FieldName_CardCode, SAPbouiCOM.Conditions cons, SAPbouiCOM.Condition con,
            ref bool BubbleEvent)
        {
            SAPbouiCOM.DBDataSource oDBDataSource = CurrentForm.DataSources.DBDataSources.Item(CurrentTableName);

            // The card code comes from the current row (Offset) of the named DB data source.
            string strSqlB = oDBDataSource.GetValue(FieldName_CardCode, oDBDataSource.Offset).ToString().Trim();
            if (string.IsNullOrEmpty(strSqlB))
            {
                // With no card code chosen, BubbleEvent is set to false so the choose-from-list
                // does not open, and an error is shown.
                BubbleEvent = false;
                SAPBoAddon.B1Addon.b.SBOApp.StatusBar.SetText("请先选择 公司..", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error);
                return;
            }

            // Fresh Conditions replace whatever was passed in, so the incoming cons and con are
            // ignored and the caller's variables are not changed.
            cons = new SAPbouiCOM.Conditions();
            con = cons.Add();
            con.Alias = "CardCode";
            con.CondVal = strSqlB;
            con.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
            // cr_AND joins this condition to the next one: the list shows only rows whose CardCode
            // matches and whose U_IsWhsAddress is "Y".
            con.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND;
            con = cons.Add();
            con.Alias = "U_IsWhsAddress";
            con.CondVal = "Y";
            con.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
            cfl.SetConditions(cons);
        }
    }
}
