/*
 * Helpers for SAP Business One forms and company data. They map form controls to the field aliases
 * they are bound to by parsing the form's XML, list data source and user table fields, find an
 * open form, and copy DBDataSource column layouts into a DataTable. They also open a print menu
 * found by template name and compute a billing weight from cargo weight and volume. Several
 * methods share the recordset oRst, so each DoQuery replaces the previous result and its values
 * must be read before the next query. SQL text is built with string formatting, with single quotes
 * doubled by EscapeSqlValue.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using SAPbouiCOM;
using SAPbobsCOM;
using System.Xml;
using System.Data;

namespace BoAddonBiz_FreightForwarder
{
    partial class Utils
    {
        /// <summary>
        /// 获取绑定指定表字段的控件uid和alias的映射(用于查询模式)
        /// </summary>
        /// <param name="form">窗体</param>
        /// <param name="fields">绑定字段集合</param>
        /// <returns></returns>
        static internal Dictionary<string, string> GetFieldUIDMapping(SAPbouiCOM.Form form, string[] fields)
        {
            Dictionary<string, string> mapping = new Dictionary<string, string>();
            // A null or empty field list returns an empty dictionary without serializing the form.
            if (fields == null || fields.Length == 0)
            {
                return mapping;
            }

            //将form对象转成xml对象
            XmlDocument xmldoc = new XmlDocument();
            // GetAsXML serializes the whole form. The lookup below uses ChildNodes[1], so the root
            // element is expected to be the second child, after the XML declaration.
            xmldoc.LoadXml(form.GetAsXML());

            //根据绑定的字段集合查询XML对象
            foreach (string item in fields)
            {
                // Null or empty aliases are skipped rather than searched for.
                if (string.IsNullOrEmpty(item))
                {
                    continue;
                }

                //取得指定字段所在的父节点
                XmlNode node = xmldoc.ChildNodes[1].SelectSingleNode(string.Format("//item/specific/databind[@alias='{0}']", item));
                // SelectSingleNode returns only the first databind with this alias anywhere under
                // an item's specific node. Two ParentNode steps climb from databind through
                // specific to the item element, whose uid becomes the key.
                if (node != null)
                {
                    //找到节点下面databind节点对应的控件,并取得控件的uid
                    string uid = node.ParentNode.ParentNode.Attributes["uid"].Value;
                    // Keys are control uids and values are aliases, so an edit text "txtNo" bound
                    // to "U_No" yields {"txtNo": "U_No"}. Add throws ArgumentException if the same
                    // uid comes up twice.
                    mapping.Add(uid, item);
                }
            }

            return mapping;
        }

        /// <summary>
        /// 获取绑定指定表字段的控件uid和alias的映射(用于矩阵)
        /// </summary>
        /// <param name="form">窗体</param>
        /// <param name="mtx_uid">矩阵控件uid</param>
        /// <param name="fields">绑定字段集合</param>
        /// <returns></returns>
        static internal Dictionary<string, string> GetMatrixFieldUIDMapping(SAPbouiCOM.Form form, string mtx_uid, string[] fields)
        {
            Dictionary<string, string> mapping = new Dictionary<string, string>();
            if (fields == null || fields.Length == 0)
            {
                return mapping;
            }

            //将form对象转成xml对象
            XmlDocument xmldoc = new XmlDocument();
            xmldoc.LoadXml(form.GetAsXML());

            //根据绑定的字段集合查询XML对象
            foreach (string item in fields)
            {
                if (string.IsNullOrEmpty(item))
                {
                    continue;
                }

                //取得指定字段所在的父节点
                XmlNode node = xmldoc.ChildNodes[1].SelectSingleNode(string.Format("//item[@uid='{0}']//column/databind[@alias='{1}']", mtx_uid, item));
                // The XPath only searches columns inside the item whose uid equals mtx_uid. Here
                // databind sits directly under column, so one ParentNode reaches the column, and
                // its uid becomes the key.
                if (node != null)
                {
                    //找到节点下面databind节点对应的控件,并取得控件的uid
                    string uid = node.ParentNode.Attributes["uid"].Value;
                    mapping.Add(uid, item);
                }
            }

            return mapping;
        }

        /// <summary>
        /// 获取当前DBDatasource中所有的字段名
        /// </summary>
        /// <param name="dbds"></param>
        /// <returns></returns>
        public static List<string> GetDbdsFields(DBDataSource dbds, bool userDefinedOnly = true)
        {
            List<string> fields = new List<string>();
            foreach (SAPbouiCOM.Field field in dbds.Fields)
            {
                // With userDefinedOnly true, only names starting with "U_" (user-defined fields)
                // are kept. With false, every field is returned in data source order.
                if (userDefinedOnly && !field.Name.StartsWith("U_"))
                {
                    continue;
                }

                fields.Add(field.Name);
            }

            return fields;
        }

        /// <summary>
        /// 获取当前窗体的用户数据源
        /// </summary>
        /// <param name="form"></param>
        /// <returns></returns>
        public static Dictionary<string, SAPbouiCOM.BoDataType> GetUserDataSource(SAPbouiCOM.Form form)
        {
            Dictionary<string, SAPbouiCOM.BoDataType> result = new Dictionary<string, SAPbouiCOM.BoDataType>();

            foreach (UserDataSource ds in form.DataSources.UserDataSources)
            {
                // Maps each user data source UID to its declared data type, in the form's
                // collection order.
                result.Add(ds.UID, ds.DataType);
            }

            return result;
        }

        /// <summary>
        /// 获取指定用户表字段
        /// </summary>
        /// <param name="company"></param>
        /// <param name="tableName"></param>
        /// <returns></returns>
        public static Dictionary<string, string> GetFields(SAPbobsCOM.Company company, string tableName)
        {
            Dictionary<string, string> fields = new Dictionary<string, string>();
            // Reads the user table definition through the DI API. Keys are field names and values
            // are their descriptions.
            UserTable t = company.UserTables.Item(tableName);
            SAPbobsCOM.Fields tFields = t.UserFields.Fields;
            // Items are indexed from 0, so the loop stops at Count - 1.
            for (int i = 0; i <= tFields.Count - 1; i++)
            {
                SAPbobsCOM.Field field = tFields.Item(i);
                fields.Add(field.Name, field.Description);
            }
            return fields;
        }

        /// <summary>
        /// 获取指定用户表字段
        /// </summary>
        /// <param name="company"></param>
        /// <param name="tableNames"></param>
        /// <returns></returns>
        public static Dictionary<string, string> GetFields(SAPbobsCOM.Company company, List<string> tableNames)
        {
            Dictionary<string, string> fields = new Dictionary<string, string>();
            Dictionary<string, string> tempfields;
            foreach (string tableName in tableNames)
            {
                tempfields = GetFields(company, tableName);
                foreach (var item in tempfields)
                {
                    // The first table that supplies a field name wins. If U_Remark exists in two
                    // tables, the description from the earlier table in tableNames is kept.
                    if (!fields.ContainsKey(item.Key))
                    {
                        fields.Add(item.Key, item.Value);
                    }
                }
            }

            return fields;
        }

        /// <summary>
        /// 获取指定用户表字段
        /// </summary>
        /// <param name="tableName"></param>
        /// <returns></returns>
        public static Dictionary<string, string> GetFields(string tableName)
        {
            Dictionary<string, string> fields = new Dictionary<string, string>();
            // Reads field metadata straight from CUFD through the shared oRst. Sys = 'N' limits
            // the query to non-system fields, and the table name is quote-escaped first.
            oRst.DoQuery(string.Format("SELECT AliasID,Descr FROM [CUFD] Where Sys = 'N' And TableID = '{0}'", EscapeSqlValue(tableName)));

            if (oRst.RecordCount > 0)
            {
                for (int i = 0; i < oRst.RecordCount; i++)
                {
                    // AliasID is stored without the prefix, so "U_" is added to match the names
                    // the other overloads and data sources use.
                    fields.Add("U_" + oRst.Fields.Item("AliasID").Value, oRst.Fields.Item("Descr").Value);
                    // MoveNext is needed to advance the recordset. Without it, every iteration
                    // would read the first row again, and Add would throw on the repeated key.
                    oRst.MoveNext();
                }
            }

            return fields;
        }

        /// <summary>
        /// 获取指定UID的窗体
        /// </summary>
        /// <param name="SBOApp"></param>
        /// <param name="FormUID"></param>
        /// <returns></returns>
        static public SAPbouiCOM.Form GetForm(SAPbouiCOM.Application SBOApp, string FormUID)
        {
            // Linear scan over the open forms. Returns null when no UniqueID matches, so callers
            // must check for null.
            foreach (SAPbouiCOM.Form form in SBOApp.Forms)
            {
                if (form.UniqueID == FormUID)
                {
                    return form;
                }
            }
            return null;
        }

        /// <summary>
        /// 将DBDataSource赋值到DataTable中
        /// </summary>
        /// <param name="dbds"></param>
        /// <param name="table"></param>
        /// <param name="userDefinedOnly"></param>
        public static void Dbds2DataTable(DBDataSource dbds, SAPbouiCOM.DataTable table, bool userDefinedOnly = true)
        {
            // Only columns are created, with the same name, type and size as the source fields. No
            // row values are copied.
            for (int i = 0; i < dbds.Fields.Count; i++)
            {
                SAPbouiCOM.Field field = dbds.Fields.Item(i);
                if (userDefinedOnly)
                {
                    if (field.Name.StartsWith("U_"))
                    {
                        table.Columns.Add(field.Name, field.Type, field.Size);
                    }
                }
                else
                {
                    table.Columns.Add(field.Name, field.Type, field.Size);
                }
            }

        }

        /// <summary>
        /// 弹出打印窗体并设置参数
        /// </summary>
        /// <param name="SBOApp"></param>
        /// <param name="TemplateFileName">模板名(需要加扩展名rpt)</param>
        /// <param name="DocEntry">单据号</param>
        public static void SetPrintSetting(SAPbouiCOM.Application SBOApp, string TemplateFileName, string DocEntry)
        {
            // Drops the last four characters, so "Invoice.rpt" becomes "Invoice". A name shorter
            // than four characters throws ArgumentOutOfRangeException.
            TemplateFileName = TemplateFileName.Substring(0, TemplateFileName.Length - 4);
            string PrintMenuUID = string.Empty;

            // The menu is found in OCMN by exact name with Type 'C'. If several rows match, the
            // first returned one is used.
            string strSql = string.Format("SELECT  MenuUID  FROM [OCMN] WHERE Name=N'{0}' AND Type='C' ", EscapeSqlValue(TemplateFileName));
            oRst.DoQuery(strSql);
            if (oRst.RecordCount > 0)
            {
                PrintMenuUID = oRst.Fields.Item("MenuUID").Value;
            }
            else
            {
                // When no menu exists, an error appears on the status bar and the method returns
                // before activating anything.
                SBOApp.StatusBar.SetText(string.Format("[{0}] 模板未导入系统.", TemplateFileName), BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error);
                return;
            }

            //触发打印菜单事件
            SBOApp.Menus.Item(PrintMenuUID).Activate();

            //截取当前激活的窗体
            SAPbouiCOM.Form form = SBOApp.Forms.ActiveForm;

            //设置单据起始号
            SAPbouiCOM.Item item1 = form.Items.Item("1000003");
            // Per the comment above, item "1000003" is the starting document number field. It
            // receives DocEntry as text.
            SAPbouiCOM.EditText EText1 = (SAPbouiCOM.EditText)item1.Specific;
            EText1.Value = DocEntry;

            //点击确定，开始生成报表
            form.Items.Item("1").Click();
        }

        /// <summary>
        /// 计算计费重量
        /// </summary>
        /// <param name="cargo">货物信息</param>
        /// <param name="service">服务信息</param>
        /// <param name="standard">计费标准</param>
        public static void CalcBillingWeight(DBDataSource cargo, DBDataSource service, string standard)
        {
            double grossWeight = 0;//毛重
            // TryParse leaves 0 when the cargo value is empty or not numeric, so a missing weight
            // counts as zero.
            double.TryParse(cargo.GetValue("U_GrossWeight", 0), out grossWeight);
            string grossWeightUnit = cargo.GetValue("U_GrossWeightUnit", 0).Trim();//毛重单位

            double volume = 0;//体积
            double.TryParse(cargo.GetValue("U_Volume", 0), out volume);
            string volumeUnit = cargo.GetValue("U_VolumeUnit", 0).Trim();//体积单位



            // A unit not found in @PELVIVIO_FF_OPRI keeps the rate 1, treating the value as already in
            // the target unit.
            double grossWeightRat = 1;//毛重单位换算比率
            double volumeRat = 1;//体积单位换算比率
            // Both unit lookups reuse oRst, so each rate is read right after its own query.
            oRst.DoQuery(string.Format("select U_Rate from [@PELVIVIO_FF_OPRI] where Code = '{0}'", EscapeSqlValue(grossWeightUnit)));
            if (oRst.RecordCount > 0)
            {
                // If U_Rate cannot be parsed, TryParse sets the rate to 0 rather than keeping 1,
                // and that side then contributes zero.
                double.TryParse(oRst.Fields.Item("U_Rate").Value.ToString(), out grossWeightRat);//获取毛重单位比率
            }

            oRst.DoQuery(string.Format("select U_Rate from [@PELVIVIO_FF_OPRI] where Code = '{0}'", EscapeSqlValue(volumeUnit)));
            if (oRst.RecordCount > 0)
            {
                double.TryParse(oRst.Fields.Item("U_Rate").Value.ToString(), out volumeRat);//获取体积单位比率
            }

            double weight = 0;//计费重量
            // The weight is scaled by its rate and then divided by 1000. For example, 2500 at rate
            // 1 gives 2.5, and a volume of 3 at rate 1 gives 3, so the billing weight is 3.
            grossWeight = grossWeight * grossWeightRat / 1000;//毛重按比率换算
            volume *= volumeRat;//体积按比率换算

            // On a tie the gross weight is taken. Both values are the same then, so the result
            // does not change.
            weight = grossWeight >= volume ? grossWeight : volume;//取两者中大的那个

            // Writes to row 0 of the service source, as text formatted with the current culture.
            service.SetValue("U_Weight", 0, weight.ToString());//将计费重量保存到服务信息中
            service.Offset = 0;
        }

        /// <summary>
        /// 将 kg 或 g 转换成 MT
        /// </summary>
        /// <param name="cargo">货物信息</param>
        /// <param name="value">毛重</param>
        public static void SetCargoGrossWeight(DBDataSource cargo, string value)
        {
            double grossWeight = 0;//毛重
            double.TryParse(cargo.GetValue("U_GrossWeight", 0), out grossWeight);
            string grossWeightUnit = cargo.GetValue("U_GrossWeightUnit", 0).Trim();//毛重单位

            double grossWeightRat = 1;//毛重单位换算比率：换算成 1(MT)
            oRst.DoQuery(string.Format("select U_Rate from [@PELVIVIO_FF_OPRI] where Code = '{0}'", EscapeSqlValue(grossWeightUnit)));
            if (oRst.RecordCount > 0)
            {
                double.TryParse(oRst.Fields.Item("U_Rate").Value.ToString(), out grossWeightRat);//获取毛重单位比率
            }

            double num = 0;
            // An unparsable input becomes 0. The stored unit's rate scales it: "500" at rate 0.001
            // gives 0.5. No division by 1000 happens here.
            double.TryParse(value,out num);
            grossWeight = num * grossWeightRat;

            // Overwrites row 0's gross weight with the converted value, again as current-culture
            // text.
            cargo.SetValue("U_GrossWeight", 0, grossWeight.ToString());//更改毛重

        }

        /// <summary>
        /// 转义SQL字符串中的单引号
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        private static string EscapeSqlValue(string value)
        {
            // Null is returned unchanged. Each single quote is doubled, so "it's" becomes "it''s"
            // inside the quoted SQL literal.
            return value == null ? value : value.Replace("'", "''");
        }
    }


}
