/*
 * Provides static helpers for an SAP Business One add-on form. They check that the partner fields
 * are filled before saving, run a search built from the form's bound fields and show the results
 * in a grid, and look up the logged-in user's employee record. Search reads the form's XML to find
 * its bound items. It turns each filled value into an SQL condition, runs the query through the
 * form's "DT_Result" data table and then reshapes the grid columns. GetCurrentUser works on its
 * own through the add-on's global company connection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SAPbouiCOM;
using SAPbobsCOM;
using System.Text.RegularExpressions;
using System.Xml;

namespace BoAddonBiz_FreightForwarder
{
    partial class Utils
    {
        /// <summary>
        /// 校验客户是否填写完整
        /// </summary>
        public static bool CheckBusinessPartner(SAPbouiCOM.Application SBOApp, SAPbouiCOM.Form oForm, string TableName, string CardName)
        {
            // Values are read at the data source's current Offset, so the check applies to the
            // record the form is positioned on; CardName is the name of a field, not a partner
            // name.
            SAPbouiCOM.DBDataSource oDBSource = oForm.DataSources.DBDataSources.Item(TableName);
            // The code is checked before the name, so an empty code shows the re-select message
            // even when the name is filled.
            if(string.IsNullOrEmpty(oDBSource.GetValue("U_CardCode", oDBSource.Offset).Trim()))
            {
                SBOApp.MessageBox("请重新选择客户，再进行保存");
                return false;
            }
            if (string.IsNullOrEmpty(oDBSource.GetValue(CardName, oDBSource.Offset).Trim()))
            {
                SBOApp.MessageBox("保存时，客户不能为空，请检查后再操作！");
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns the number of grid rows, or 0 when no condition was entered or nothing matched.
        /// uds_field is a ';'-separated list of "alias:column" pairs that maps date user data
        /// sources to SQL columns.
        /// </summary>
        public static int Search(string uds_field, string select, SAPbouiCOM.Form form,SAPbouiCOM.Application app, SAPbobsCOM.Company company, string tablename)
        {
            //获取检索条件
            List<string> conditions = new List<string>();          
            
            var dataSource = Utils.GetUserDataSource(form);
            List<string> tables = new List<string>();
            // Captures the names written as [@Name] in the SQL, e.g. "[@AVA_FF_OMOT]" yields
            // "AVA_FF_OMOT"; their fields are then used as a field-name-to-caption map.
            System.Text.RegularExpressions.Regex r = new System.Text.RegularExpressions.Regex("(?<=\\[@)\\w+(?=\\])");
            MatchCollection maches = r.Matches(select);
            foreach(Match m in maches)
            {
                tables.Add(m.Value);
            }
            //获取表字段

            var dbfields = Utils.GetFields(company, tables);
            // Adds the creator column so the grid keeps it visible with a readable caption.
            dbfields.Add("UserSign", "创建人");
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(form.GetAsXML());
            //find all binding elements
            XmlNodeList nodes = doc.ChildNodes[1].SelectNodes(string.Format("//item/specific/databind[@databound='1']"));
            foreach(XmlNode node in nodes)
            {
                var itemuid = node.ParentNode.ParentNode.Attributes["uid"].Value;
                if(node.Attributes["alias"] != null)
                {
                    var alias = node.Attributes["alias"].Value;
                    var table = node.Attributes["table"].Value;
                    if (dbfields.ContainsKey(alias) || dataSource.ContainsKey(alias) )
                    {
                        // Items bound to the searched table give a LIKE condition from row 0, e.g.
                        // U_CardCode = C001 gives "U_CardCode like '%C001%'"; single quotes are
                        // doubled so the value stays inside the literal.
                        if(table == tablename)
                        {
                            if(dbfields.ContainsKey(alias))  //依照sql的字段接着拼？表示数据库的条件
                            {
                                var value = form.DataSources.DBDataSources.Item(tablename).GetValue(alias, 0).Trim();
                                if(value.Length > 0)
                                {
                                    conditions.Add(string.Format("{0} like '%{1}%'", alias, value.Replace("'", "''")));
                                }
                            }
                        }
                        else if(dataSource.ContainsKey(alias))
                        {
                            var value = form.DataSources.UserDataSources.Item(alias).Value.Trim();
                            if (value.Length > 0)
                            {
                                // Only date user data sources become conditions: an alias ending
                                // in _S gives >=, one ending in _E gives <=. The column comes from
                                // uds_field, e.g. "D_S:T0.DocDate" turns alias D_S with value v
                                // into "T0.DocDate >= 'v'".
                                if (dataSource[alias] == BoDataType.dt_DATE)  //日期类型的时间判断条件
                                {
                                    if (alias.EndsWith("_S"))   //起始日期
                                    {
                                        conditions.Add(string.Format("{0} >= '{1}'", uds_field.Split(';').SingleOrDefault(s => s.Split(':')[0] == alias).Split(':')[1], value.Replace("'", "''")));
                                    }
                                    else if (alias.EndsWith("_E"))  //截止日期
                                    {
                                      conditions.Add(string.Format("{0} <= '{1}'", uds_field.Split(';').SingleOrDefault(s => s.Split(':')[0] == alias).Split(':')[1], value.Replace("'", "''")));
                                    }
                                }
                            }
                        }
                    }
                }                              
            }
            
            // Without conditions no query runs, so an empty search never loads the whole table.
            if(conditions.Count == 0)
            {
                app.MessageBox("还没有输入任何查询条件！");
                return 0;
            }

            Grid grid = form.Items.Item("grid").Specific;
            SAPbouiCOM.DataTable rs = form.DataSources.DataTables.Item("DT_Result");
            // A null select falls back to the whole table; the WHERE is appended, so a supplied
            // select must not already end in a WHERE or ORDER BY clause.
            select = select ?? string.Format("select * from [{0}]", tablename);
            select += " WHERE " + string.Join(" AND ", conditions.ToArray());
            rs.ExecuteQuery(select);
            grid.DataTable = rs;
            // This hides the first column only for now: the loop below sets the visibility of
            // every column, column 0 included.
            grid.Columns.Item(0).Visible = false;
            for(int i = 0; i < grid.Columns.Count; i++)
            {
                grid.Columns.Item(i).Editable = false;
                // A recordset is created for each column, even when the column needs no lookup.
                Recordset recordset = company.GetBusinessObject(BoObjectTypes.BoRecordset);
                string propertable = string.Empty;
                // Captions are still the raw SQL column names here, so the code columns listed
                // below are turned into combo boxes that show the Name from their lookup tables
                // instead of the stored Code.
                switch (grid.Columns.Item(i).TitleObject.Caption)
                {
                    case "U_TransportType":
                    case "U_TransportMode":
                        propertable = "[@AVA_FF_OMOT]";
                        break;
                    case "U_TrandeMethod":
                        propertable = "[@AVA_FF_OTRM]";
                        break;
                    case "U_Bargain":
                        propertable = "[@AVA_FF_BAMD]";
                        break;
                    case "UserSign":
                        propertable = "[OUSR]";
                        break;
                    default:
                        propertable = string.Empty;
                        break;
                }

                if (!string.IsNullOrEmpty(propertable))
                {
                    if(propertable == "[OUSR]")
                    {
                        grid.Columns.Item(i).Type = BoGridColumnType.gct_ComboBox;
                        var column = grid.Columns.Item(i) as ComboBoxColumn;
                        column.DisplayType = BoComboDisplayType.cdt_Description;
                        // Only unlocked users are loaded, so rows created by locked users show no
                        // description.
                        recordset.DoQuery("select USERID,U_NAME,USER_CODE from OUSR Where Locked = 'N'");
                        for (int k = 0; k < recordset.RecordCount; k++)
                        {
                            column.ValidValues.Add(recordset.Fields.Item("USERID").Value, recordset.Fields.Item("U_Name").Value);
                            recordset.MoveNext();
                        }
                    }
                    else
                    {
                        grid.Columns.Item(i).Type = BoGridColumnType.gct_ComboBox;
                        var column = grid.Columns.Item(i) as ComboBoxColumn;
                        column.DisplayType = BoComboDisplayType.cdt_Description;
                        recordset.DoQuery("select Code,Name from " + propertable);
                        for (int k = 0; k < recordset.RecordCount; k++)
                        {
                            column.ValidValues.Add(recordset.Fields.Item("Code").Value, recordset.Fields.Item("Name").Value);
                            recordset.MoveNext();
                        }
                    }
                }

                // Known fields get their description as the caption and are shown. Columns whose
                // name contains Chinese characters (range 一 to 龥), such as ones aliased that way
                // in the SQL, stay visible as they are. All other columns are hidden.
                if (dbfields.ContainsKey(grid.Columns.Item(i).TitleObject.Caption))
                {
                    grid.Columns.Item(i).TitleObject.Caption = dbfields[grid.Columns.Item(i).TitleObject.Caption];
                    grid.Columns.Item(i).Visible = true;
                }
                else if (new System.Text.RegularExpressions.Regex("[一-龥]+").Match(grid.Columns.Item(i).TitleObject.Caption).Success)
                {
                    grid.Columns.Item(i).Visible = true;

                }
                else
                    grid.Columns.Item(i).Visible = false;
            }

            // One row with DocEntry 0 is taken as the empty-result case of the data table; the
            // query must return a DocEntry column for this check.
            if(rs.Rows.Count == 1 && rs.GetValue("DocEntry", 0) == 0)
            {
                app.MessageBox("没有查询到符合条件的结果，请重新设定条件进行查询");
                return 0;
            }

            app.StatusBar.SetText(string.Format("检索到{0}条结果", rs.Rows.Count), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success);
            grid.AutoResizeColumns();                        
            return rs.Rows.Count;
        }

        /// <summary>
        /// Returns an anonymous object read through dynamic, so callers use its empID and Operator
        /// members by name.
        /// </summary>
        public static dynamic GetCurrentUser()
        {
            //获取当前用户
            Recordset oRS = SAPBoAddon.B1Addon.b.SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string USER_NAME = string.Empty, USER_CODE = string.Empty;
            string ver = @"SELECT T0.empID, T0.firstName+T0.lastName AS Name,T0.jobTitle  
FROM [OHEM] T0 INNER JOIN [OUSR] T1 ON ISNULL(T0.userId,0)=T1.USERID 
WHERE T1.USERID={0} ";
            // UserSignature is the logged-in user's internal USERID. The ISNULL maps employees
            // without a linked user to 0.
            oRS.DoQuery(string.Format(ver, SAPBoAddon.B1Addon.b.SBOCompany.UserSignature));

            //获取审核人信息 方法：
            //1、查出登陆人的USERID，根据USERID搜索OHEM用户绑定表，查出对应的用户信息；
            //2、通过OHEM查出员工岗位，第一步查询出来不为空；
            //3、第二步查询的员工岗位，判断是否为空，如果为空，则审核人姓名为，用户姓名OH_EM，如果不为空，审核人姓名为OHEM，员工岗位
            if (oRS.RecordCount > 0)
            {
                USER_CODE = oRS.Fields.Item("empID").Value.ToString().Trim();
                // The job title, when present, is used as the display name; otherwise firstName
                // and lastName are joined with no space between them.
                if (!string.IsNullOrEmpty(oRS.Fields.Item("jobTitle").Value))   //如果岗位不为空
                {
                    USER_NAME = oRS.Fields.Item("jobTitle").Value.Trim();
                }
                else
                    USER_NAME = oRS.Fields.Item("Name").Value;

            }
            // When no employee is linked to the user, empID is "-1" and Operator stays empty.
            USER_CODE = string.IsNullOrEmpty(USER_CODE) ? "-1" : USER_CODE;
            return new { empID = USER_CODE, Operator = USER_NAME };
        }
        
    }
}
