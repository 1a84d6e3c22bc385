/*
 * Enforces per-user visibility on SAP Business One forms and supplies small form and query helpers
 * for the add-on. Superuser status and the person IDs that GetPersons returns for the signed-in
 * user decide the outcome. ChooseFormListAuthority narrows a choose-from-list to records whose
 * UserSign is one of those IDs. MenuAuthority lets previous/next browsing pass only when the
 * target record's UserSign is in that list; otherwise it cancels the menu event and
 * OpenNewBusinessObject loads an allowed record through find mode. The other helpers join selected
 * addresses, copy a pack type into open forms and read an ATD date.
 */
using SAPbobsCOM;
using SAPbouiCOM;
using B1Addon = SAPBoAddon.B1Addon;
using B1AddonBase = SAPBoAddon.B1AddonBase;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BoAddonBiz_FreightForwarder
{
    internal partial class Utils
    {
        /// <summary>
        /// 获取地址分号链接
        /// </summary>
        /// <param name="pVal"></param>
        /// <returns></returns>
        public static string GetAddress(SAPBoAddon.B1AddonBase.B1ChooseFormList pVal)
        {
            // Each non-empty Address is followed by a semicolon, so rows "A", "", "B" give "A;B;";
            // an empty selection returns an empty string.
            string strReturn = string.Empty;
            for (int i = 0; i < pVal.SelectedObjects.Rows.Count; i++)
            {
                if (!string.IsNullOrEmpty(pVal.SelectedObjects.GetValue("Address", i).ToString()))
                {
                    strReturn += string.Format("{0};", pVal.SelectedObjects.GetValue("Address", i).ToString());
                }
            }
            return strReturn;
        }

        /// <summary>
        /// 设置包装类型
        /// </summary>
        /// <param name="Uds_OtherListFormUID"></param>
        /// <param name="Form_OBNO"></param>
        public static void SetPackType(FormType_PackType Uds_OtherListFormUID, Form Form_OBNO)
        {
            string UDSPackTypeName = "109";
            // The user data source named after the enum value holds the UID of an open list form;
            // when it is empty there is nothing to update.
            string UDSFormUID = Form_OBNO.DataSources.UserDataSources.Item(Uds_OtherListFormUID.ToString()).ValueEx;
            if (string.IsNullOrEmpty(UDSFormUID))
            {
                return;
            }
            Form Form_UDS = B1Addon.b.SBOApp.Forms.Item(UDSFormUID);
            Grid Grid_Items = Form_UDS.Items.Item("Grid").Specific;
            string CardCode = string.Empty;
            string PackType = Form_OBNO.DataSources.UserDataSources.Item("PackType").ValueEx;
            // Pack-type item UID "109" is used by default and "67" only for OARP_UID.
            if (Uds_OtherListFormUID == FormType_PackType.OARP_UID)
            {
                UDSPackTypeName = "67";
            }
            for (int i = 0; i < Grid_Items.Rows.Count; i++)
            {
                // Column 1 of each grid row is used as the UID of an open form, despite the
                // variable name.
                CardCode = Grid_Items.DataTable.GetValue(1, i);
                Form Form_Item = B1Addon.b.SBOApp.Forms.Item(CardCode);
                EditText Etd_UDSType = Form_Item.Items.Item(UDSPackTypeName).Specific as EditText;
                // Writing into the DB data source bound to the edit text, at its current offset,
                // sets the record value directly instead of typing into the control.
                DBDataSource Dbds_OBNO = Form_Item.DataSources.DBDataSources.Item(Etd_UDSType.DataBind.TableName);
                string AliasName = Etd_UDSType.DataBind.Alias;
                Dbds_OBNO.SetValue(AliasName, Dbds_OBNO.Offset, PackType);
            }
        }

        /// <summary>
        /// 获取业务单ATD日期
        /// </summary>
        /// <param name="BopEntry">业务单DocEntry号</param>
        /// <param name="BPType">业务单行为代码(A,S,L,O)</param>
        /// <returns></returns>
        internal static string GetBopATDDate(string BopEntry, string BPType)
        {
            Dictionary<string, string> dictionary = new Dictionary<string, string>();
            dictionary.Add("A", "@PELVIVIO_FF_OBNO");
            dictionary.Add("S", "@PELVIVIO_SE_OBNO");
            dictionary.Add("L", "@PELVIVIO_LN_OBNO");
            dictionary.Add("O", "@PELVIVIO_OR_OBNO");
            // Missing input returns today's date as a short date string, while the query path
            // returns DateTime.ToString(), so the two formats differ.
            if (string.IsNullOrEmpty(BopEntry) || string.IsNullOrEmpty(BPType))
            {
                return DateTime.Now.ToShortDateString();
            }
            // Only "A", "S", "L" and "O" are keys; any other letter makes the indexer throw
            // KeyNotFoundException.
            string tableName = dictionary[BPType];
            int docEntry;
            // A non-numeric BopEntry leaves docEntry at 0, and the query then looks for DocEntry
            // 0.
            int.TryParse(BopEntry, out docEntry);
            // ISNULL swaps a null U_ATD for the server's current date, so the warning branch below
            // runs only when no row matches.
            string SQLString = string.Format(@"SELECT ISNULL(U_ATD,GETDATE()) as U_ATD  FROM [{0}] WHERE DocEntry={1} ", tableName, docEntry);
            oRst.DoQuery(SQLString);
            DateTime dt;
            if (oRst.RecordCount > 0)
            {
                dt = oRst.Fields.Item("U_ATD").Value;
            }
            else
            {
                B1Addon.b.SBOApp.StatusBar.SetText("业务单未维护ATD日期", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Warning);
                dt = DateTime.Now;
            }
            return dt.ToString();
        }

        /// <summary>
        /// 设置选择列表
        /// </summary>
        /// <param name="CurrentFormEx">当前选择列表关联的Form</param>
        /// <param name="ObjectType">当前选择列表所选的Object</param>
        /// <param name="BubbleEvent"></param>
        internal static void ChooseFormListAuthority(Form CurrentFormEx, string ObjectType, ref bool BubbleEvent)
        {
            // 如果不存在该选择框则直接返回
            if (CurrentFormEx.ChooseFromLists.Count <= 0)
            {
                return;
            }
            Conditions Cdns_OITM;
            Condition Cdn_OITM;
            // Only the choose-from-list with UID "-1" is examined, and only when its object type
            // matches the one passed in.
            ChooseFromList Cfl_Assets = CurrentFormEx.ChooseFromLists.Item("-1");
            // 如果所选的业务对象类型与传入的类型一致
            if (Cfl_Assets.ObjectType == ObjectType)
            {
                // 获取现有用户的对应的人员
                IList<int> PersonIDs = GetPersons(B1Addon.b.SBOCompany.UserSignature);
                // This fresh Conditions object is discarded when the manager/finance branch
                // reassigns Cdns_OITM.
                Cdns_OITM = new Conditions();
                Cdn_OITM = Cdns_OITM.Add();
                // Superusers and users in the finance department query get the list's existing
                // conditions reapplied unchanged, with no UserSign filter.
                if (IsManager(B1Addon.b.SBOCompany.UserSignature) || IsFinanceUserID())
                {
                    //如果UserSignature为负责人,则不需要增加过滤条件
                    Cdns_OITM = Cfl_Assets.GetConditions();
                    Cfl_Assets.SetConditions(Cdns_OITM);
                    return;
                }
                // With several IDs the OR chain is bracketed, e.g. IDs [5, 7] give (UserSign = 5
                // OR UserSign = 7).
                if (PersonIDs.Count > 1)
                {
                    Cdn_OITM.BracketOpenNum = 1;
                }
                Cdn_OITM.Alias = "UserSign";
                Cdn_OITM.Operation = BoConditionOperation.co_EQUAL;
                if (PersonIDs.Count > 0)
                {
                    Cdn_OITM.CondVal = PersonIDs[0].ToString();
                }
                else
                {
                    // With no person IDs the single condition compares UserSign to -2 instead of
                    // leaving the list unfiltered.
                    Cdn_OITM.CondVal = "-2";
                }
                int i;
                for (i = 1; i < PersonIDs.Count; i++)
                {
                    // The OR relationship is set on the previous condition before the next one is
                    // appended, which is how conditions are linked.
                    Cdn_OITM.Relationship = BoConditionRelationship.cr_OR;
                    Cdn_OITM = Cdns_OITM.Add();
                    Cdn_OITM.Alias = "UserSign";
                    Cdn_OITM.Operation = BoConditionOperation.co_EQUAL;
                    Cdn_OITM.CondVal = PersonIDs[i].ToString();
                }
                if (PersonIDs.Count > 1)
                {
                    Cdn_OITM.BracketCloseNum = 1;
                }
                Cfl_Assets.SetConditions(Cdns_OITM);
            }
        }

        /// <summary>
        /// 设置上、下一张菜单权限
        /// </summary>
        /// <param name="pVal">菜单事件</param>
        /// <param name="CurrentFormEx">当前Form</param>
        /// <param name="ObjectType">对象类型</param>
        /// <param name="BubbleEvent"></param>
        internal static void MenuAuthority(B1AddonBase.B1MenuEvent pVal, Form CurrentFormEx, string ObjectType, ref bool BubbleEvent)
        {
            // Only these four menu UIDs are handled; other menu events leave BubbleEvent
            // untouched.
            if (pVal.MenuUID == "1288" || pVal.MenuUID == "1289" || pVal.MenuUID == "1290" || pVal.MenuUID == "1291")
            {
                // Superusers browse without restriction.
                if (IsManager(B1Addon.b.SBOCompany.UserSignature))
                {
                    BubbleEvent = true;
                    return;
                }
                IList<int> PersonIDs = GetPersons(B1Addon.b.SBOCompany.UserSignature);
                string CurrentObjectKey = GetCurrentObjectKey(CurrentFormEx.UniqueID);
                bool Result = IsNextBusinessObjectUserID(PersonIDs, ObjectType, CurrentObjectKey, pVal.MenuUID);
                if (!Result)
                {
                    // Cancelling the event stops the default navigation; OpenNewBusinessObject
                    // then loads a record the user may see, or shows a message.
                    BubbleEvent = false;
                    OpenNewBusinessObject(PersonIDs, ObjectType, CurrentObjectKey, CurrentFormEx.UniqueID, CurrentFormEx.DataBrowser.BrowseBy, pVal.MenuUID);
                }
                else
                {
                    BubbleEvent = true;
                }
            }
        }

        /// <summary>
        /// 判断当前人是否为财务部门人员
        /// </summary>
        /// <returns></returns>
        internal static bool IsFinanceUserID()
        {
            // The department value '1' is the one the summary calls finance; TOP 1 is enough
            // because only existence matters.
            string SQLString = @"SELECT top 1 * FROM OUSR Where Department = '1' And UserID = " + B1Addon.b.SBOCompany.UserSignature.ToString();
            Recordset Rs_Manager = (Recordset)B1Addon.b.SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            Rs_Manager.DoQuery(SQLString);
            if (Rs_Manager.RecordCount > 0)
            {
                return true;
            }
            return false;
        }

        internal static IList<int> GetFinanceID()
        {
            IList<int> FinanceIDs = new List<int>();
            Recordset Rs_Manager = (Recordset)B1Addon.b.SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Returns the user IDs listed in the detail rows of @PELVIVIO_ODRP documents whose
            // header U_UserCode is the current user's code.
            string SQLString = @"
                            SELECT T2.UserID,T1.U_UserCode
                            FROM [@PELVIVIO_ODRP] T0
	                            INNER JOIN [@PELVIVIO_DRP1] T1 ON T0.DocEntry = T1.DocEntry
	                            INNER JOIN OUSR T2 ON T1.U_UserCode = T2.User_Code
	                            INNER JOIN OUSR T3 ON T0.U_UserCode = T3.User_Code
                            Where T3.UserID = {0}
                            ";
            SQLString = string.Format(SQLString, B1Addon.b.SBOCompany.UserSignature);
            Rs_Manager.DoQuery(SQLString);
            // The recordset is walked with MoveNext, bounded by RecordCount.
            for (int i = 0; i < Rs_Manager.RecordCount; i++)
            {
                int UserID = Rs_Manager.Fields.Item("UserID").Value;
                FinanceIDs.Add(UserID);
                Rs_Manager.MoveNext();
            }
            return FinanceIDs;
        }
        /// <summary>
        /// 判断当前人是否为经理
        /// </summary>
        /// <returns></returns>
        private static bool IsManager(int CurrentUserID)
        {
            // A user counts as a manager when its OUSR row has SUPERUSER = 'Y'; this overload
            // takes the user ID as an argument.
            string SQLString = @"SELECT * FROM OUSR Where UserID = {0} And SUPERUSER = 'Y'";
            SQLString = string.Format(SQLString, CurrentUserID.ToString());
            Recordset Rs_Manager = (Recordset)B1Addon.b.SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            Rs_Manager.DoQuery(SQLString);
            if (Rs_Manager.RecordCount > 0)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// 判断当前人是否为经理
        /// </summary>
        /// <returns></returns>
        internal static bool IsManager()
        {
            // Same check as the private overload, fixed to the signed-in user.
            string SQLString = @"SELECT * FROM OUSR Where UserID = {0} And SUPERUSER = 'Y'";
            SQLString = string.Format(SQLString, B1Addon.b.SBOCompany.UserSignature.ToString());
            Recordset Rs_Manager = (Recordset)B1Addon.b.SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            Rs_Manager.DoQuery(SQLString);
            if (Rs_Manager.RecordCount > 0)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// 判断下、上一张是否是可见的
        /// </summary>
        /// <param name="UserIDs"></param>
        /// <param name="ObjectType"></param>
        /// <param name="ObjectKey"></param>
        /// <param name="Command"></param>
        /// <returns></returns>
        private static bool IsNextBusinessObjectUserID(IList<int> UserIDs, string ObjectType, string ObjectKey, string Command)
        {
            // Without a current key there is no reference record, so browsing is treated as not
            // allowed and the caller falls back to OpenNewBusinessObject.
            if (string.IsNullOrEmpty(ObjectKey))
            {
                return false;
            }
            Recordset Rs_Result = GetNextBusinessObjectSQL(Command, ObjectType, ObjectKey);
            if (Rs_Result.RecordCount > 0)
            {
                // Only the first returned row's UserSign is compared against the allowed IDs.
                int UserID = Rs_Result.Fields.Item("UserSign").Value;
                if (UserIDs.Contains(UserID))
                {
                    return true;
                }
                return false;
            }
            return false;
        }
        /// <summary>
        /// 根据条件打开下一张单据
        /// </summary>
        /// <param name="UserIDs"></param>
        /// <param name="ObjectType"></param>
        /// <param name="ObjectKey"></param>
        /// <param name="FormUID"></param>
        /// <param name="ItemUID"></param>
        /// <param name="Command"></param>
        private static void OpenNewBusinessObject(IList<int> UserIDs, string ObjectType, string ObjectKey, string FormUID, string ItemUID, string Command)
        {
            Recordset Rs_Result;
            string DocEntry = string.Empty;
            // With no current record, 1288 becomes 1290 and 1289 becomes 1291 and the query runs
            // with a null key; 1290 and 1291 stay unchanged.
            if (string.IsNullOrEmpty(ObjectKey))
            {
                //如果找不到当前记录,则默认登录的是找单
                if ("1288" == Command)
                {
                    Command = "1290";
                }

                if ("1289" == Command)
                {
                    Command = "1291";
                }

                Rs_Result = GetNextBusinessObjectSQL(Command, UserIDs, ObjectType, null);
            }
            else
            {
                Rs_Result = GetNextBusinessObjectSQL(Command, UserIDs, ObjectType, ObjectKey);
            }
            // When no allowed record exists the form stays on the current document and the user
            // gets an error status message.
            if (Rs_Result.RecordCount <= 0)
            {
                //如果没有符合条件的记录 则保留在当前单据
                B1Addon.b.SBOApp.SetStatusBarMessage("您没有浏览其他数据的权限，请与管理员联系进行权限分配。。", BoMessageTime.bmt_Medium, true);
                return;
            }
            DocEntry = Rs_Result.Fields.Item("DocEntry").Value.ToString();
            Form curForm = B1Addon.b.SBOApp.Forms.Item(FormUID);
            // Find mode makes the value written below act as a search criterion.
            if (curForm.Mode != BoFormMode.fm_FIND_MODE)
            {
                curForm.Mode = BoFormMode.fm_FIND_MODE;
            }
            // The BrowseBy item is enabled because a key field may be locked, and a disabled item
            // cannot take the value.
            curForm.Items.Item(ItemUID).Enabled = true;
            EditText Etd_Key_DocEntry = curForm.Items.Item(ItemUID).Specific;
            Etd_Key_DocEntry.Value = DocEntry;
            // Clicking item "1" runs the search, loading the document with that DocEntry.
            curForm.Items.Item("1").Click();
        }
    }
}
