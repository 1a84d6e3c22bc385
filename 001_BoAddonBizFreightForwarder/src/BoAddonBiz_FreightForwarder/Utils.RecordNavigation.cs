/*
 * Finds the next, previous, first or last record of a user-defined object and works out which
 * users' records the current user may browse. The object's table name is looked up in OUDO from
 * its code, and each navigation query picks one DocEntry from that table, with or without a filter
 * on UserSign. The list of allowed user IDs comes from GetPersons, which walks the user's sales
 * team, its child teams, a shared-team flag and delegation records. Every query runs on a
 * recordset from the add-on's shared company connection, and GetCurrentObjectKey supplies the
 * current key from the open form.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Forms;
namespace BoAddonBiz_FreightForwarder
{
    partial class Utils
    {
        /// <summary>
        /// Runs one TOP 1 query for the command code that only considers rows whose UserSign is in
        /// UserIDs, and returns the recordset so the caller can read DocEntry and UserSign from its
        /// current row.
        /// </summary>
        private static SAPbobsCOM.Recordset GetNextBusinessObjectSQL(string Command, IList<int> UserIDs, string ObjectType, string DocEntry = null)
        {
            string sql = string.Empty;
            string tableName = string.Empty;
            var oRst = SAPBoAddon.B1Addon.b.SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            tableName = GetBusinessObjectTableName(ObjectType);
            switch (Command)
            {
                // Two inner queries are tagged OrderID 1 and 2. The first takes the smallest
                // DocEntry above the current key, and the second takes the smallest DocEntry
                // overall. The outer TOP 1 ordered by OrderID prefers the first, so the search
                // wraps around. Example: allowed keys 3, 7 and 9 with current key 9 give an empty
                // first branch, so 3 is returned.
                case "1288":
                    sql = @"
							SELECT TOP 1 * 
							FROM (
                                    SELECT * FROM (
                                        SELECT Top 1 T0.DocEntry,T0.UserSign,1 OrderID
                                        FROM {0} T0
                                        Where T0.DocEntry >{1} And T0.UserSign in ({2})
                                        Order By DocEntry asc
                                    ) T0
									UNION ALL
                                    SELECT * FROM (
                                        SELECT Top 1 T0.DocEntry,T0.UserSign,2 OrderID
                                        FROM {0} T0
                                        Where T0.UserSign in ({2})
                                        Order By DocEntry asc
                                    ) T1
							) T0 
                            Order By OrderID";
                    break;
                // Mirror of the case above: the largest DocEntry below the current key, falling
                // back to the largest overall. With allowed keys 3, 7 and 9 and current key 3, the
                // query returns 9.
                case "1289":
                    sql = @"
								SELECT Top 1 * 
								FROM ( 
                                        SELECT * FROM (
										    SELECT Top 1 T0.DocEntry ,T0.UserSign,1 OrderID
										    FROM {0} T0
										    Where T0.DocEntry < {1} And T0.UserSign in ({2})
                                            Order By DocEntry desc
										) T0
										UNION ALL
                                        SELECT * FROM (
										    SELECT Top 1 T0.DocEntry ,T0.UserSign,2 OrderID
										    FROM {0} T0
										    Where T0.UserSign in ({2})
                                            Order By DocEntry desc
										) T1
								) T0
                                Order By OrderID";
                    break;
                // Does not use placeholder {1}, so the current key has no effect and the smallest
                // DocEntry among the allowed users is returned.
                case "1290":
                    sql = @"
                                    SELECT Top 1 T0.DocEntry ,T0.UserSign
                                    FROM {0} T0
                                    Where T0.UserSign in ({2})
                                    Order By T0.DocEntry Asc
                                    ";
                    break;
                // Like the previous case but ordered descending, so it returns the largest allowed
                // DocEntry.
                case "1291":
                    sql = @"
                                    SELECT Top 1 T0.DocEntry ,T0.UserSign
                                    FROM {0} T0
                                    Where T0.UserSign in ({2})
                                    Order By T0.DocEntry Desc
                                    ";
                    break;
            }
            // Builds the text for the IN clause. For example, IDs [5, 12] give "5,12," and the
            // trailing comma is cut off below.
            string oUserIDs = string.Empty;
            foreach (int UserID in UserIDs)
            {
                oUserIDs += UserID.ToString() + ",";
            }
            if (oUserIDs.Length > 0)
            {
                oUserIDs = oUserIDs.Substring(0, oUserIDs.Length - 1);
            }
            else
            {
                // An empty user list still has to produce IN clause text, so the single value -2
                // is put in its place.
                oUserIDs = "-2";
            }
            // The key goes through FormatDocEntry, so only an invariant integer string or an empty
            // string is placed into the SQL text.
            sql = string.Format(sql, tableName, FormatDocEntry(DocEntry), oUserIDs);
            oRst.DoQuery(sql);
            return oRst;
        }
        /// <summary>
        /// Unfiltered counterpart: it uses the same command codes but has no UserSign condition and
        /// no wrap-around. For the next and previous commands at either end of the table, the
        /// recordset comes back with no rows.
        /// </summary>
        private static SAPbobsCOM.Recordset GetNextBusinessObjectSQL(string Command, string ObjectType, string ObjectKey)
        {
            string sql = string.Empty;
            string tableName = string.Empty;
            var oRst = SAPBoAddon.B1Addon.b.SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            tableName = GetBusinessObjectTableName(ObjectType);
            switch (Command)
            {
                case "1288":
                    sql = @"
                                    SELECT Top 1 T0.DocEntry,T0.UserSign
                                    FROM {0} T0
                                    Where T0.DocEntry > {1}
                                    Order By T0.DocEntry Asc";
                    break;
                case "1289":
                    sql = @"
                                    SELECT Top 1 T0.DocEntry ,T0.UserSign
                                    FROM {0} T0
                                    Where T0.DocEntry < {1}
                                    Order By T0.DocEntry Desc";
                    break;
                case "1290":
                    sql = @"
                                    SELECT Top 1 T0.DocEntry ,T0.UserSign
                                    FROM {0} T0
                                    Order By T0.DocEntry Asc";
                    break;
                case "1291":
                    sql = @"
                                    SELECT Top 1 T0.DocEntry ,T0.UserSign
                                    FROM {0} T0
                                    Order By T0.DocEntry Desc";
                    break;
            }
            // Only {0} and {1} are used here, because this overload has no user list.
            sql = string.Format(sql, tableName, FormatDocEntry(ObjectKey));
            oRst.DoQuery(sql);
            return oRst;
        }
        /// <summary>
        /// Trims and parses the value as an invariant integer. For example, " 42 " becomes "42",
        /// while null or "abc" becomes an empty string.
        /// </summary>
        private static string FormatDocEntry(string value)
        {
            int key;
            if (value != null && int.TryParse(value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out key))
            {
                return key.ToString(CultureInfo.InvariantCulture);
            }
            return string.Empty;
        }
        private static string GetBusinessObjectTableName(string ObjectType)
        {
            string sql = string.Empty;
            var oRst = SAPBoAddon.B1Addon.b.SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            sql = @"SELECT '[@'+ TableName +']' TableName FROM OUDO Where Code = '"+ (ObjectType ?? string.Empty).Replace("'", "''") + "'";
            oRst.DoQuery(sql);
            return oRst.Fields.Item("TableName").Value;
        }
        /// <summary>
        /// Collects the user IDs whose records the given user may browse. The first query follows
        /// the user's employee (OHEM) to their team membership (HTM1/OHTM). If the user has no
        /// employee, membership or team, nothing else runs and the list comes back empty.
        /// </summary>
        private static IList<int> GetPersons(int CurrentUserID)
        {
            IList<int> UsePersons = new List<int>();
            string sql = @"
                                    SELECT T0.UserID,T1.SalesPrson,T2.role,T3.teamID,t3.descriptio,T3.U_FatherID,T3.U_IsShare
                                    FROM OUSR T0
	                                    INNER JOIN OHEM T1 ON T0.USERID = T1.userId
	                                    INNER JOIN HTM1 T2 ON T1.empID = T2.empID
	                                    INNER JOIN OHTM T3 ON T2.teamID = T3.teamID
                                    Where T0.UserID = {0}
                                    ";
            var oRst = SAPBoAddon.B1Addon.b.SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            sql = string.Format(sql, CurrentUserID);
            oRst.DoQuery(sql);
            if (oRst.RecordCount > 0)
            {
                // Only the first row is read, so when a user belongs to several teams, only one
                // team's description and share flag are used.
                int UserID = CurrentUserID;
                string GroupID = oRst.Fields.Item("descriptio").Value;
                string IsShare = oRst.Fields.Item("U_IsShare").Value;
                UsePersons.Add(UserID);
                // Adds the other members of the same team. Teams are matched on their description
                // cast to nvarchar(30), not on teamID.
                sql = @"
                                SELECT T0.UserID,T0.User_Code,T0.U_Name,T1.SalesPrson,T2.role,T3.teamID,t3.descriptio,T3.U_FatherID
                                FROM OUSR T0
	                                INNER JOIN OHEM T1 ON T0.USERID = T1.userId
	                                INNER JOIN HTM1 T2 ON T1.empID = T2.empID
	                                INNER JOIN OHTM T3 ON T2.teamID = T3.teamID
                                Where cast(T3.descriptio as nvarchar(30)) = '{0}' And T0.UserID <> {1}
                                ";
                sql = string.Format(sql, (GroupID ?? string.Empty).Replace("'", "''"), oRst.Fields.Item("UserID").Value);
                oRst.DoQuery(sql);
                for(int i=0;i< oRst.RecordCount; i++)
                {
                    UserID = oRst.Fields.Item("UserID").Value;
                    UsePersons.Add(UserID);
                    oRst.MoveNext();
                }
                IList<string> UseTeam = new List<string>();
                // Fills UseTeam with every descendant team below the user's team, and the loop
                // that follows adds all members of each of them.
                GetTeam(UseTeam, GroupID);

                foreach (string GroupBy in UseTeam)
                {
                    sql = @"
                                SELECT T0.UserID,T0.User_Code,T0.U_Name,T1.SalesPrson,T2.role,T3.teamID,t3.descriptio,T3.U_FatherID
                                FROM OUSR T0
	                                INNER JOIN OHEM T1 ON T0.USERID = T1.userId
	                                INNER JOIN HTM1 T2 ON T1.empID = T2.empID
	                                INNER JOIN OHTM T3 ON T2.teamID = T3.teamID
                                Where cast(T3.descriptio as nvarchar(30)) = '{0}'
                                ";
                    sql = string.Format(sql, (GroupBy ?? string.Empty).Replace("'", "''"));
                    oRst.DoQuery(sql);
                    for (int i = 0; i < oRst.RecordCount; i++)
                    {
                        UserID = oRst.Fields.Item("UserID").Value;
                        UsePersons.Add(UserID);
                        oRst.MoveNext();
                    }
                }
                // When the user's team has U_IsShare set to "Y", the other members of that team
                // are queried and added again. The list keeps these repeats, which an IN list
                // tolerates.
                if (IsShare == "Y")
                {
                    sql = @"
                                SELECT T0.UserID,T0.User_Code,T0.U_Name,T1.SalesPrson,T2.role,T3.teamID,t3.descriptio,T3.U_FatherID
                                FROM OUSR T0
	                                INNER JOIN OHEM T1 ON T0.USERID = T1.userId
	                                INNER JOIN HTM1 T2 ON T1.empID = T2.empID
	                                INNER JOIN OHTM T3 ON T2.teamID = T3.teamID
                                Where T0.UserID <> {1} And cast(T3.descriptio as nvarchar(30)) = '{0}'
                                ";
                    sql = string.Format(sql, (GroupID ?? string.Empty).Replace("'", "''"), CurrentUserID);
                    oRst.DoQuery(sql);
                    for (int i = 0; i < oRst.RecordCount; i++)
                    {
                        UserID = oRst.Fields.Item("UserID").Value;
                        UsePersons.Add(UserID);
                        oRst.MoveNext();
                    }
                }
                //代理获取
                sql = @"
                            SELECT T3.UserID,T0.U_UserCode
                            FROM [@PELVIVIO_ODRP] T0
	                            INNER JOIN [@PELVIVIO_DRP1] T1 ON T0.DocEntry = T1.DocEntry
	                            INNER JOIN OUSR T2 ON T1.U_UserCode = T2.User_Code
	                            INNER JOIN OUSR T3 ON T0.U_UserCode = T3.User_Code
                            Where T2.UserID = {0}
                            ";
                // Finds delegation records whose detail lines name the current user, and adds the
                // user IDs of the header's U_UserCode, so the current user can browse those users'
                // records.
                sql = string.Format(sql, CurrentUserID);
                oRst.DoQuery(sql);
                for (int i = 0; i < oRst.RecordCount; i++)
                {
                    UserID = oRst.Fields.Item("UserID").Value;
                    UsePersons.Add(UserID);
                    oRst.MoveNext();
                }
            }
                // The current user's own ID is first in the list whenever the team lookup
                // succeeded.
                return UsePersons;
        }
        /// <summary>
        /// Uses the connection's UserSignature, which is the logged-in user's internal ID, the same
        /// kind of value stored in UserSign.
        /// </summary>
        internal static IList<int> GetPersons()
        {
            return GetPersons(SAPBoAddon.B1Addon.b.SBOCompany.UserSignature);
        }
        /// <summary>
        /// Depth-first walk over U_FatherID, which holds the parent team's description. Example: if
        /// A is the parent of B and B is the parent of C, starting from A gives [B, C].
        /// </summary>
        private static void GetTeam(IList<string> UseTeam, string GroupID)
        {
            string sql = @"SELECT descriptio FROM OHTM T0 Where T0.U_FatherID = '{0}'";
            sql = string.Format(sql, (GroupID ?? string.Empty).Replace("'", "''"));
            var oRst = SAPBoAddon.B1Addon.b.SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            oRst.DoQuery(sql);
            for(int i = 0; i < oRst.RecordCount; i++)
            {
                string teamName = oRst.Fields.Item("descriptio").Value;
                UseTeam.Add(teamName);
                // The recursive call opens its own recordset, so this loop's row position is
                // unaffected before MoveNext.
                GetTeam(UseTeam, teamName);
                oRst.MoveNext();
            }
        }
        /// <summary>
        /// Reads the key from the item that the form's DataBrowser browses by. It enables that item
        /// first, then returns the edit text's string value unchanged.
        /// </summary>
        private static string GetCurrentObjectKey(string FormUID)
        {
            var oForm = SAPBoAddon.B1Addon.b.SBOApp.Forms.Item(FormUID);
            string DataBrowser = oForm.DataBrowser.BrowseBy;
            oForm.Items.Item(DataBrowser).Enabled = true;
            SAPbouiCOM.EditText txtDocEntry = oForm.Items.Item(DataBrowser).Specific;
            return txtDocEntry.Value;
        }
    }
}
