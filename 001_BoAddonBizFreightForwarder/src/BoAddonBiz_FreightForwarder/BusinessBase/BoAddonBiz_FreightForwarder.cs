/*
 * Produces serial numbers for business documents through one shared instance.
 * GetSerialNumberByProc asks a stored procedure for a number, keyed by the form's business object
 * type and, for four form types, by its transport type, and writes the result to U_SerialNum on
 * the form's main data source. CreateSerialNumber builds a number inside a company transaction. It
 * reads a header row and its rule lines from two user tables, then joins fixed text, the current
 * date and a counter that restarts when the stored date falls in a new year, month or day.
 * RecordSerialNumInUds keeps the first serial number seen in the LSerNum user data source.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.SqlClient;
using SAPBoAddon;
using SAPbobsCOM;
using SAPbouiCOM;
using System.Resources;

namespace BoAddonBiz_FreightForwarder.BusinessBase
{
    /// <summary>
    /// 貿易序號
    /// </summary>
    class SerialNumber
    {
        /// <summary>
        /// SingleTon
        /// </summary>
        static object mylock = new object();
        /// <summary>
        /// Created lazily by GetInstance, and the static lock object guards its first assignment.
        /// </summary>
        static SerialNumber Instance;
        /// <summary>
        /// Private, so the only instance comes from GetInstance.
        /// </summary>
        private SerialNumber()
        {

        }
        /// <summary>
        /// 貿易序號實例
        /// </summary>
        /// <returns></returns>
        public static SerialNumber GetInstance()
        {
            // The outer check skips the lock once the instance exists. The inner check under the
            // lock stops two threads that both saw null from each creating an instance.
            if (Instance == null)
            {
                lock (mylock)
                {
                    if (Instance == null)
                    {
                        Instance = new SerialNumber();
                    }
                }
            }
            return Instance;
        }
        /// <summary>
        /// 是不是存在 要恢復的序號
        /// </summary>
        public bool ExistsRecoveryNumber { get; set; }
        /// <summary>
        /// 需要恢復的序號
        /// </summary>
        public string RecoveryNumber { get; set; }
        /// <summary>
        /// 需要恢復的運輸類別
        /// </summary>
        public string RecoveryTransportType { get; set; }

        /// <summary>
        /// 第一個無效序號
        /// </summary>
        private string FirstInvalidNum { get; set; }

        /// <summary>
        /// Doubles single quotes so a value can sit inside the quoted literals of the SQL built
        /// below. Null passes through as null, which string.Format writes as empty text.
        /// </summary>
        private static string EscapeSql(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }
        /// <summary>
        /// 调用存储过程,取到序列号并赋值相应单据上
        /// </summary>
        /// <param name="oForm"></param>
        public void GetSerialNumberByProc(SAPbouiCOM.Form oForm)
        {
            string TransportType = string.Empty;
            string Sqlstr = string.Empty;
            SAPbobsCOM.Recordset oRecordset = (SAPbobsCOM.Recordset)B1Addon.b.SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            // Finds the DB data source whose table is bound to the item the form browses by, so
            // the same code serves any document form. Values are read and written at that data
            // source's current Offset.
            SAPbouiCOM.DBDataSource Item_Dt = oForm.DataSources.DBDataSources.Item(((dynamic)oForm.Items.Item(oForm.DataBrowser.BrowseBy).Specific).DataBind.TableName);
            string SerNum = string.Empty;
            // Only these four form types pass a transport type. For any other form it stays empty
            // and the procedure receives N''.
            if (oForm.TypeEx == "PELVIVIO_FF_BusinessOpera" || oForm.TypeEx == "PELVIVIO_SE_BusinessOpera" || oForm.TypeEx == "PELVIVIO_LN_BusinessOpera" || oForm.TypeEx == "PELVIVIO_OR_BusinessOpera")//海空陸提 此處要生成貿易序號
            {
                TransportType = Item_Dt.GetValue("U_TransportType", Item_Dt.Offset).Trim();
            }
            string SerialNumberType = oForm.BusinessObject.Type;
            Sqlstr = string.Format("EXEC PELVIVIO_AL_GetSerialNumber N'{0}',N'{1}'  ", EscapeSql(SerialNumberType), EscapeSql(TransportType));
            oRecordset.DoQuery(Sqlstr);
            // When the procedure returns no rows, U_SerialNum keeps its existing value. When it
            // returns several, only the first row's SerNum is used.
            if (oRecordset.RecordCount > 0)
            {
                SerNum = oRecordset.Fields.Item("SerNum").Value;
                Item_Dt.SetValue("U_SerialNum", Item_Dt.Offset, SerNum);
            }
        }
        /// <summary>
        /// 取序號中第一個數字之前的運輸類別前綴
        /// </summary>
        /// <returns></returns>
        private string GetTransType(string CurrentNum)
        {
            IEnumerable<char> q = from cItem in CurrentNum where char.IsNumber(cItem) select cItem;

            // Takes the text before the first digit, so "SEA2301" gives "SEA".
            string s = CurrentNum.Substring(0, CurrentNum.IndexOf(q.ElementAt(0)));
            return s;
        }
        /// <summary>
        /// 获取UDS的序列号记录.
        /// </summary>
        /// <param name="oForm"></param>
        public void RecordSerialNumInUds(SAPbouiCOM.Form oForm)
        {
            SAPbouiCOM.DBDataSource Item_Dt = oForm.DataSources.DBDataSources.Item(((dynamic)oForm.Items.Item(oForm.DataBrowser.BrowseBy).Specific).DataBind.TableName);
            // Fills LSerNum only while it is blank, so later calls keep the first value recorded
            // and ignore later changes to U_SerialNum.
            if (string.IsNullOrEmpty(oForm.DataSources.UserDataSources.Item("LSerNum").ValueEx.Trim()))
            {
                oForm.DataSources.UserDataSources.Item("LSerNum").ValueEx = Item_Dt.GetValue("U_SerialNum", Item_Dt.Offset).Trim();
            }
        }
        /// <summary>
        /// 生成序號
        /// </summary>
        /// <param name="FormType">單據類型</param>
        public string CreateSerialNumber(string FormType, string SerialNumber = "")
        {
            SAPbobsCOM.Recordset oRecordset;
            string SerNum = string.Empty;//序號
            string ObjCode = string.Empty;//關聯對象編號
            int Length = 0;//編碼長度
            IList<SerialNumberRule> Rules = new List<SerialNumberRule>();//序號規則列表
            string datetimepattern = string.Empty;//日期格式占位符
            NumberRuleResetReference reset = NumberRuleResetReference.Year;
            int start = 0;//自增日期起始位置
            int end = 0;//自增日期終止位置

            // The header and rule reads below run inside this transaction, so their UPDLOCK hints
            // hold the rows until the finally block ends it.
            if (!B1Addon.b.SBOCompany.InTransaction) B1Addon.b.SBOCompany.StartTransaction();
            try
            {
                oRecordset = (SAPbobsCOM.Recordset)B1Addon.b.SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
                oRecordset.DoQuery("SELECT Code,U_IsAutoKey,U_Length,U_CurrentKey FROM [@PELVIVIO_FF_ONNM] With(UPDLOCK) Where U_ObjectCode = '" + EscapeSql(FormType) + "'");
                // Returns "" when FormType has no numbering header or automatic keys are switched
                // off. These returns still pass through the finally block, which commits.
                if (oRecordset.RecordCount <= 0)
                {
                    return "";
                }
                if (oRecordset.Fields.Item("U_IsAutoKey").Value == "N") return "";
                SerNum = oRecordset.Fields.Item("U_CurrentKey").Value;
                // A non-empty SerialNumber argument replaces the stored current key as the base
                // from which the date and counter are read.
                if (!string.IsNullOrEmpty(SerialNumber)) { SerNum = SerialNumber; }
                ObjCode = oRecordset.Fields.Item("Code").Value;
                Length = oRecordset.Fields.Item("U_Length").Value;
                // Each rule line becomes one segment of the number, and segments are joined in the
                // order the rows are returned.
                oRecordset.DoQuery("SELECT Lineid,U_StartsWith,U_EndsWith,U_CharType,U_AlterType,U_Reset,U_Chars FROM [@PELVIVIO_FF_NNM1] With(UPDLOCK) Where Code = '" + EscapeSql(ObjCode) + "'");
                if (oRecordset.RecordCount > 0)
                    for (int i = 0; i < oRecordset.RecordCount; i++)
                    {
                        SerialNumberRule Rule = new SerialNumberRule();
                        Rule.StartsWith = oRecordset.Fields.Item("U_StartsWith").Value;
                        Rule.EndsWith = oRecordset.Fields.Item("U_EndsWith").Value;
                        string CharType = oRecordset.Fields.Item("U_CharType").Value;
                        switch (CharType)
                        {
                            case "F"://固定
                                Rule.CharType = NumberRuleCharType.Fixed;
                                break;
                            case "C":
                                Rule.CharType = NumberRuleCharType.Alterable;
                                break;
                            case "S":
                                Rule.CharType = NumberRuleCharType.Serial;
                                break;
                            default:
                                break;
                        }
                        string AlterType = oRecordset.Fields.Item("U_AlterType").Value;
                        switch (AlterType)
                        {
                            case "I":
                                Rule.AlterType = NumberRuleAlterable.Int;
                                // reset, datetimepattern, start and end are shared by the whole
                                // call rather than kept per rule. When several lines set them, the
                                // last line read wins.
                                string str = oRecordset.Fields.Item("U_Reset").Value;
                                switch (str)
                                {
                                    case "Y":
                                        Rule.Reset = NumberRuleResetReference.Year;
                                        reset = NumberRuleResetReference.Year;
                                        break;
                                    case "M":
                                        Rule.Reset = NumberRuleResetReference.Month;
                                        reset = NumberRuleResetReference.Month;
                                        break;
                                    case "D":
                                        Rule.Reset = NumberRuleResetReference.Day;
                                        reset = NumberRuleResetReference.Day;
                                        break;
                                }
                                break;
                            case "D":
                                Rule.AlterType = NumberRuleAlterable.Datetime;
                                datetimepattern = oRecordset.Fields.Item("U_Chars").Value;
                                // start and end record where the date segment sits in a finished
                                // number. The counter step uses them to read the date back out of
                                // the previous number.
                                start = Rule.StartsWith;
                                end = Rule.EndsWith;
                                break;
                        }
                        Rule.Chars = oRecordset.Fields.Item("U_Chars").Value;
                        Rules.Add(Rule);
                        oRecordset.MoveNext();
                    }

                if (Rules.Count > 0)//编码规则列表>0则进一步编码
                {
                    string NewInnerCode = string.Empty;
                    foreach (var item in Rules)
                    {
                        switch (item.CharType)
                        {
                            case NumberRuleCharType.Fixed:
                                item.AutoKey += item.Chars;
                                break;
                            case NumberRuleCharType.Alterable:
                                // Alterable segments are added only for date rules. For example,
                                // Chars "yyMM" appends the two-digit year followed by the
                                // two-digit month.
                                if (item.AlterType == NumberRuleAlterable.Datetime) item.AutoKey += DateTime.Now.ToString(item.Chars);
                                break;
                            case NumberRuleCharType.Serial:
                                if (item.AlterType == NumberRuleAlterable.Int)
                                {
                                    string tmp = string.Empty;
                                    if (string.IsNullOrEmpty(SerNum)) tmp = "0";
                                    else
                                    {
                                        // Positions are 1-based and inclusive, so start 4 and end
                                        // 7 take the four characters at indexes 3 to 6. With no
                                        // date rule, start stays 0 and today is used, so the
                                        // comparison below always matches and the counter never
                                        // restarts.
                                        DateTime lstDateTime = start == 0 ? DateTime.Now : DateTime.ParseExact(SerNum.Substring(start - 1, end - start + 1), datetimepattern, System.Globalization.CultureInfo.InvariantCulture);
                                        // When the compared date component differs from today's,
                                        // the counter restarts from 0. Otherwise the previous
                                        // counter is cut out of SerNum at this rule's own
                                        // positions.
                                        switch (reset)
                                        {
                                            case NumberRuleResetReference.Year:
                                                if (lstDateTime.Year != DateTime.Now.Year) tmp = "0"; else tmp = SerNum.Substring(item.StartsWith - 1, item.EndsWith - item.StartsWith + 1);
                                                break;
                                            case NumberRuleResetReference.Month:
                                                if (lstDateTime.Month != DateTime.Now.Month) tmp = "0"; else tmp = SerNum.Substring(item.StartsWith - 1, item.EndsWith - item.StartsWith + 1);
                                                break;
                                            case NumberRuleResetReference.Day:
                                                if (lstDateTime.Day != DateTime.Now.Day) tmp = "0"; else tmp = SerNum.Substring(item.StartsWith - 1, item.EndsWith - item.StartsWith + 1);
                                                break;
                                            default:
                                                break;
                                        }
                                    }
                                    // The width is EndsWith - StartsWith + 1. StartsWith 9 and
                                    // EndsWith 12 give the format "0000", so a previous counter
                                    // "0041" becomes "0042" and a restart gives "0001". Going past
                                    // the width yields extra digits: "9999" becomes "10000".
                                    item.AutoKey += (decimal.Parse(tmp) + 1).ToString("".PadLeft(item.EndsWith - item.StartsWith + 1, '0'));
                                }
                                break;
                        }
                        NewInnerCode += item.AutoKey;
                    }
                    // The joined segments replace the previous number entirely.
                    SerNum = NewInnerCode;
                }
                else//自增長
                {
                    // With no rule lines, the whole stored key is treated as a number. With Length
                    // 6, "000123" becomes "000124" and an empty key becomes "000001".
                    SerNum = (decimal.Parse(string.IsNullOrEmpty(SerNum) ? "0" : SerNum) + 1).ToString("".PadLeft(Length, '0'));
                }

                // The new number is only returned, and this method does not write it back to
                // U_CurrentKey.
                return SerNum;
            }
            catch (Exception ex)
            {
                // Rolls back before rethrowing, so the finally block then finds no open
                // transaction and commits nothing.
                if (B1Addon.b.SBOCompany.InTransaction) B1Addon.b.SBOCompany.EndTransaction(BoWfTransOpt.wf_RollBack);
                throw ex;
            }
            finally
            {
                // Commits on success and on the early returns. Because only InTransaction is
                // checked, a transaction the caller had already opened is also committed here.
                if (B1Addon.b.SBOCompany.InTransaction) B1Addon.b.SBOCompany.EndTransaction(BoWfTransOpt.wf_Commit);
            }
        }
    }
    /// <summary>
    /// 字符類型
    /// </summary>
    enum NumberRuleCharType
    { 
        /// <summary>
        /// 固定字符
        /// </summary>
        Fixed,
        /// <summary>
        /// 可變字符
        /// </summary>
        Alterable,
        /// <summary>
        /// 序列號
        /// </summary>
        Serial 
    }
    /// <summary>
    /// 序列變化類型
    /// </summary>
    enum NumberRuleAlterable
    { 
        /// <summary>
        /// 日期
        /// </summary>
        Datetime,
        /// <summary>
        /// 數字
        /// </summary>
        Int 
    }
    /// <summary>
    /// 年月日重置類型參數
    /// </summary>
    enum NumberRuleResetReference 
    { 
        /// <summary>
        /// 年
        /// </summary>
        Year, 
        /// <summary>
        /// 月
        /// </summary>
        Month, 
        /// <summary>
        /// 日
        /// </summary>
        Day 
    }
}
