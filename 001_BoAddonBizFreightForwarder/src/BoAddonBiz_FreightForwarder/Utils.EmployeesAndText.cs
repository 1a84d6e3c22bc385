/*
 * Helpers for SAP Business One documents that look up employees through recordset queries on OHEM,
 * OUDP and OHPS, plus two text helpers. SelectShowEmpId finds an employee by job title or full
 * name. It then calls GetDemptment and GetClientService to fill the current row's U_Groups and
 * U_ServiceName fields. The second SelectClientName overload later reads U_Groups back to limit a
 * choose-from-list to 客服 positions in that department. Each lookup opens its own Recordset and
 * reads only the first row returned.
 */
using SAPBoAddon;
using SAPbobsCOM;
using SAPbouiCOM;
using System;
using System.Linq;
using System.Windows.Forms;

namespace BoAddonBiz_FreightForwarder
{
    partial class Utils
    {
        /// <summary>
        /// 设置单据中的客服和挂靠部门.
        /// </summary>
        public static void SelectShowEmpId(DBDataSource dbds,string empName,bool service=true)
        {
            Recordset rs = B1Addon.b.SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string sql = @"SELECT empID FROM OHEM WHERE  jobTitle=N'{0}' Or (firstName+lastName) = '{0}'";
            // Single quotes are doubled so a name containing an apostrophe stays inside the SQL
            // literal, and a null name becomes an empty search.
            sql = string.Format(sql, (empName ?? string.Empty).Replace("'", "''"));
            rs.DoQuery(sql);
            // When several employees match, only the first row's empID is used; with no match the
            // data source is left unchanged.
            if (rs.RecordCount>0)
            {
                string empId = Convert.ToString(rs.Fields.Item("empID").Value).Trim().ToString();
                if (!string.IsNullOrEmpty(empId))
                {
                    int EmpId = Convert.ToInt32(empId);
                    // Values are written at dbds.Offset, the row the data source is positioned on;
                    // U_Groups becomes an empty string when the employee has no department.
                    dbds.SetValue("U_Groups", dbds.Offset, GetDemptment(EmpId));
                    if (service)
                    {
                        dbds.SetValue("U_ServiceName", dbds.Offset, GetClientService(EmpId));
                    }
                }
            }
        }
        /// <summary>
        /// 获取挂靠部门.
        /// </summary>
        public static string GetDemptment(int empID)
        {
            Recordset rs = B1Addon.b.SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string sql = @"SELECT T1.Name
                                                FROM OHEM T0
	                                                INNER JOIN OUDP T1 ON T0.dept = T1.Code 
                                                Where T0.empID = {0}";
            sql = string.Format(sql, empID);
            rs.DoQuery(sql);
            // Returns empty when the employee does not exist or their dept code has no OUDP entry,
            // because the inner join then drops the row.
            if (rs.RecordCount>0)
            {
               return rs.Fields.Item("Name").Value;
            }
            return "";
        }
        /// <summary>
        /// 获取客服名称.
        /// </summary>
        public static string GetClientService(int empID)
        {
            Recordset rs = B1Addon.b.SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string sql = @"
                                    SELECT T0.firstName+T0.lastName Name,T0.jobTitle
                                    FROM OHEM T0
	                                    INNER JOIN OHEM T1 ON T0.position = (SELECT TOP 1 posID FROM OHPS WHERE name='客服') And T0.dept = T1.dept
                                    Where T1.empID = {0}
                                    Order by T0.jobTitle";
            sql = string.Format(sql, empID);
            rs.DoQuery(sql);
            if (rs.RecordCount>0)
            {
                // Only the first row in jobTitle order is used; its job title is preferred, and
                // the concatenated first and last name is the fallback.
                if (!string.IsNullOrEmpty(Convert.ToString(rs.Fields.Item("jobTitle").Value)))
                {
                    return rs.Fields.Item("jobTitle").Value;
                }
                else
                {
                    return rs.Fields.Item("Name").Value;
                }
            }
            return "";
        }
        /// <summary>
        /// 筛选出所有的客服
        /// </summary>
        public static void SelectClientName(ChooseFromList cfl)
        {
            Conditions conds = new Conditions();
            Recordset rs = B1Addon.b.SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            rs.DoQuery(string.Format(@"select posID from OHPS where name = '客服'"));
            // If no 客服 position exists, SetConditions is not called and the list keeps its earlier
            // conditions.
            if (rs.RecordCount > 0)
            {
                Condition cond = conds.Add();
                cond.Alias = "Position";
                cond.CondVal = Convert.ToString(rs.Fields.Item("posID").Value).Trim().ToString();
                cond.Operation = BoConditionOperation.co_EQUAL;
                cfl.SetConditions(conds);
            }
        }
        /// <summary>
        /// 筛选某部门下所有的客服.
        /// </summary>
        public static void SelectClientName(ChooseFromList cfl, DBDataSource dbds)
        {
            Conditions conds = new Conditions();
            string param_Dept = string.Empty;
            string param_Post = string.Empty;
            // U_Groups holds the department name that SelectShowEmpId wrote, so it is mapped back
            // to an OUDP code here.
            string depatName = dbds.GetValue("U_Groups", dbds.Offset).Trim();
            Recordset rs = (Recordset)B1Addon.b.SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string sql = "SELECT TOP 1 Code FROM OUDP  WHERE Name='{0}'";
            sql = string.Format(sql, (depatName ?? string.Empty).Replace("'", "''"));
            rs.DoQuery(sql);
            if (rs.RecordCount > 0)
            {
                param_Dept = Convert.ToString(rs.Fields.Item("Code").Value).Trim().ToString();
            }
            string sql2 = @"SELECT TOP 1  posID FROM OHPS WHERE name='客服'";
            Recordset rs2 = (Recordset)B1Addon.b.SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            rs2.DoQuery(sql2);
            if (rs2.RecordCount > 0)
            {
                param_Post = Convert.ToString(rs2.Fields.Item("posID").Value).Trim().ToString();
            }
            // Both the department code and the position ID must be found; otherwise the list's
            // conditions are left as they were.
            if (!string.IsNullOrEmpty(param_Dept) && !string.IsNullOrEmpty(param_Post))
            {
                Condition cond = conds.Add();
                cond.Alias = "Position";
                cond.CondVal = param_Post.Trim().ToString();
                cond.Operation = BoConditionOperation.co_EQUAL;
                // cr_AND on the first condition links it to the next one, so a row must match both
                // position and department.
                cond.Relationship = BoConditionRelationship.cr_AND;
                cond = conds.Add();
                cond.Alias = "dept";
                cond.CondVal = param_Dept.Trim().ToString();
                cond.Operation = BoConditionOperation.co_EQUAL;
                cfl.SetConditions(conds);
            }
        }
        #region 全角转半角
        /// <summary>
        /// 把全角转成半角.
        /// </summary>
      public static  string ToDBC(string input)
       {
           char[] c = input.ToCharArray();
           for (int i = 0; i < c.Length; i++)
           {
               // The ideographic space U+3000 maps to an ordinary space.
               if (c[i] == 12288)
               {
                   c[i] = (char)32;
                   continue;
               }
               // Full-width forms 65281–65374 sit 65248 above ASCII 33–126: for example, 'Ａ'
               // (65313) minus 65248 gives 65, 'A'. Other characters pass through unchanged.
               if (c[i] > 65280 && c[i] < 65375)
                   c[i] = (char)(c[i] - 65248);
           }
           return new string(c);
       }
        #endregion

      #region 字符转换成日期.(相当于access的cdate)
      /// <summary>
      /// 字符转换成日期.(相当于access的cdate)
      /// </summary>
      /// <param name="value">20131214</param>
      /// <returns>2013-12-14</returns>
      public static DateTime ToDatetime(string value)
      {
          if (value.Length < 8)
          {
              throw new Exception("不是合法的日期字符串");
          }
          // Only the first eight characters are read, as yyyyMMdd: '20131214' gives 2013, 12 and
          // 14, which are parsed as '2013-12-14'. Anything after them is ignored, and non-digit or
          // out-of-range parts make Convert.ToDateTime throw.
          string year = value.Substring(0, 4);
          string month = value.Substring(4, 2);
          string day = value.Substring(6, 2);
          DateTime date = Convert.ToDateTime(year + "-" + month + "-" + day);
          return date;
      }
      #endregion
    }
}
