/*
 * Turns a list of Condition objects into the text of a SQL WHERE clause. Each condition adds an
 * optional opening bracket, a column alias, an operator, a value, an optional closing bracket and
 * an AND/OR connector. GetSQLWhere() skips conditions with empty values while keeping the bracket
 * structure, and trims a trailing connector. GetSQLWhere(Name) puts Name before every alias and
 * keeps every condition. Add appends new conditions to the list given to the constructor.
 */
using System;
using System.Collections.Generic;

namespace BoAddonBiz_FreightForwarder.Cost
{
    public class Conditions
    {
        /// <summary>
        /// The list passed to the constructor, held by reference, so conditions added here and by
        /// the caller show up in the same list.
        /// </summary>
        private List<Condition> m_ConditionList;
        public Conditions(List<Condition> ConditionList)
        {
            this.m_ConditionList = ConditionList;
        }

        /// <summary>
        /// Leaves m_ConditionList null; both GetSQLWhere overloads then return an empty string.
        /// </summary>
        private Conditions() { }
        /// <summary>
        /// Creates a blank Condition, appends it to the shared list and returns it so the caller
        /// can fill in its fields.
        /// </summary>
        public Condition Add()
        {
            Condition retVal = new Condition();
            this.m_ConditionList.Add(retVal);
            return retVal;
        }



        /// <summary>
        /// Builds the clause in list order. A null or empty list gives an empty string.
        /// </summary>
        internal string GetSQLWhere()
        {
            string strSQLWhere = string.Empty;
            string strTempSQLWhere = string.Empty;

            string strChar = "'";
            string strChars = "''";
            if (this.m_ConditionList == null) return string.Empty;
            if (this.m_ConditionList.Count == 0) return string.Empty;

            foreach (Condition item in m_ConditionList)
            {
                // Conditions with an empty value are skipped, but not their brackets: an opening
                // one stands before the next condition, and a closing one after the last, which
                // then takes the skipped condition's connector; a group left empty is dropped.
                if (string.IsNullOrEmpty(item.CondVal))
                {
                    // With both flags equal (no brackets, or an opening and closing bracket
                    // together), the skipped condition leaves nothing behind.
                    if (item.BracketOpenNum == item.BracketCloseNum) continue;
                    if (item.BracketOpenNum) { strSQLWhere += " ( "; continue; }
                    // Otherwise the flag is a closing bracket. Example: A (open bracket, value x,
                    // AND) then B (empty, close bracket, AND). After A the text is " ( a = N'x'
                    // AND ". B removes " AND " and appends " ) AND ", giving " ( a = N'x' ) AND ".
                    if (strSQLWhere.EndsWith(" ( ")) { strSQLWhere = strSQLWhere.Substring(0, strSQLWhere.Length - 3); continue; }
                    if (strSQLWhere.EndsWith(" AND ")) strSQLWhere = strSQLWhere.Substring(0, strSQLWhere.Length - 5);
                    if (strSQLWhere.EndsWith(" OR ")) strSQLWhere = strSQLWhere.Substring(0, strSQLWhere.Length - 4);
                    strSQLWhere += " ) " + (item.Relationship == ConditionRelationship.cr_AND ? " AND " : item.Relationship == ConditionRelationship.cr_OR ? " OR " : "");
                }
                else
                {
                    strTempSQLWhere = "";
                    if (item.BracketOpenNum) strTempSQLWhere += " ( ";
                    strTempSQLWhere += item.Alias;
                    // An operation outside these cases adds no operator between alias and value.
                    switch (item.Operation)
                    {
                        case ConditionOperation.co_EQUAL:
                            strTempSQLWhere += " = ";
                            break;
                        case ConditionOperation.co_LIKE:
                            strTempSQLWhere += @" LIKE ";
                            break;
                        case ConditionOperation.co_GRATER_THAN:
                            strTempSQLWhere += @" > ";
                            break;
                        case ConditionOperation.co_LESS_THAN:
                            strTempSQLWhere += @" < ";
                            break;
                        case ConditionOperation.co_GRATER_EQUAL:
                            strTempSQLWhere += @" >= ";
                            break;
                        case ConditionOperation.co_LESS_EQUAL:
                            strTempSQLWhere += @" <= ";
                            break;
                        case ConditionOperation.co_Not_EQUAL:
                            strTempSQLWhere += @" <> ";
                            break;
                    }

                    // The value is put in as written, without quotes, so it can name another
                    // column or expression.
                    if (item.IsEqualOtherAilas)
                    {
                        strTempSQLWhere += item.CondVal;
                    }
                    else
                    {
                        // Escaping works on a copy, so the condition itself is not changed.
                        string strCondVal = item.CondVal.Replace(strChar, strChars);
                        if (item.Operation == ConditionOperation.co_LIKE)
                        {
                            // LIKE matches anywhere: the value "ab" becomes N'%ab%'.
                            strTempSQLWhere += @"N'%" + strCondVal + @"%'";
                        }
                        else
                        {
                            strTempSQLWhere += @"N'" + strCondVal + @"'";
                        }
                    }
                    if (item.BracketCloseNum) strTempSQLWhere += " ) ";
                    switch (item.Relationship)
                    {
                        case ConditionRelationship.cr_AND:
                            strTempSQLWhere += " AND ";
                            break;
                        case ConditionRelationship.cr_OR:
                            strTempSQLWhere += " OR ";
                            break;
                        case ConditionRelationship.cr_NONE:
                            break;
                    }
                    strSQLWhere += strTempSQLWhere;
                }
            }

            //去掉语句最后的AND或者OR
            if (strSQLWhere.EndsWith(" AND ") || strSQLWhere.EndsWith(" OR "))
            {
                // Removes 4 characters in both cases. " OR " goes entirely; for " AND " a single
                // space remains, so "x = N'1' AND " becomes "x = N'1' ".
                strSQLWhere = strSQLWhere.Substring(0, strSQLWhere.Length - 4);
            } 

            return strSQLWhere;
        }
        /// <summary>
        /// Differs from GetSQLWhere(). Name is placed directly before each alias (e.g. "T0." plus
        /// "U_Code" gives "T0.U_Code"). Conditions with a null or empty value are kept as N'' or
        /// N'%%'. A trailing AND/OR stays in the result.
        /// </summary>
        internal string GetSQLWhere(string Name)
        {
            string strSQLWhere = string.Empty;
            string strTempSQLWhere = string.Empty;
            if (this.m_ConditionList == null) return string.Empty;
            if (this.m_ConditionList.Count == 0) return string.Empty;

            foreach (Condition item in m_ConditionList)
            {
                strTempSQLWhere = "";
                if (item.BracketOpenNum) strTempSQLWhere += " ( ";
                strTempSQLWhere += Name + item.Alias;
                switch (item.Operation)
                {
                    case ConditionOperation.co_EQUAL:
                        strTempSQLWhere += " = ";
                        break;
                    case ConditionOperation.co_LIKE:
                        strTempSQLWhere += @" LIKE ";
                        break;
                    case ConditionOperation.co_GRATER_THAN:
                        strTempSQLWhere += @" > ";
                        break;
                    case ConditionOperation.co_LESS_THAN:
                        strTempSQLWhere += @" < ";
                        break;
                    case ConditionOperation.co_GRATER_EQUAL:
                        strTempSQLWhere += @" >= ";
                        break;
                    case ConditionOperation.co_LESS_EQUAL:
                        strTempSQLWhere += @" <= ";
                        break;
                    case ConditionOperation.co_Not_EQUAL:
                        strTempSQLWhere += @" <> ";
                        break;
                }
                // A null value is treated as empty and quotes are doubled, so the literal is
                // always closed.
                string strCondVal = (item.CondVal ?? string.Empty).Replace("'", "''");
                if (item.Operation == ConditionOperation.co_LIKE)
                {
                    strTempSQLWhere += @"N'%" + strCondVal + @"%'";
                }
                else
                {
                    strTempSQLWhere += @"N'" + strCondVal + @"'";
                }
                if (item.BracketCloseNum) strTempSQLWhere += " ) ";
                switch (item.Relationship)
                {
                    case ConditionRelationship.cr_AND:
                        strTempSQLWhere += " AND ";
                        break;
                    case ConditionRelationship.cr_OR:
                        strTempSQLWhere += " OR ";
                        break;
                    case ConditionRelationship.cr_NONE:
                        break;
                }
                strSQLWhere += strTempSQLWhere;
            }

            return strSQLWhere;
        }
    }
}
