/*
 * Fills SAP Business One form combo boxes from database tables and writes each field's default
 * code into the form's data sources. InitialItemComboBox and ComboBox_InitialItem build a SELECT
 * from the caller's column, table, filter and sort text, then add one valid value per returned
 * row. ComboBox_SelectDefault returns the code of the row flagged U_DefaultValue = 'Y'. The Main
 * and Cargo helpers walk a map of combo item UID to bound field name, pick the lookup table for
 * each field, and call those builders. Transport type lists and defaults come from the transport
 * modes linked to the logged-in user's business type when there are any.
 */
using System.Collections.Generic;
using System;
using System.Linq;
using SAPbobsCOM;
using SAPbouiCOM;
using SAPBoAddon;
using System.Data;

namespace BoAddonBiz_FreightForwarder
{
    partial class Utils
    {
        #region<Initial Combobox Item>
        /// <summary>
        /// Initial Item combox
        /// </summary>
        /// <param name="company">the company</param>
        /// <param name="item">the Item</param>
        /// <param name="value">value field</param>
        /// <param name="description">description field</param>
        /// <param name="table">table name</param>
        /// <param name="order">sorted field</param>
        /// <param name="default_value">default value</param>
        /// <param name="where">query condition</param>
        /// <param name="add_empty">add empty field</param>
        /// <param name="IsNew">add New field</param>
        /// <param name="clear_before">add item fields before clear</param>
        public static void InitialItemComboBox(SAPbobsCOM.Company company, SAPbouiCOM.Item item, string value, string description, string table, string order = null, string default_value = null, string where = null, bool add_empty = true, bool IsNew = true, bool clear_before = true)
        {
            try
            {
                SAPbobsCOM.Recordset oRst = company.GetBusinessObject(BoObjectTypes.BoRecordset);
                // The U_DefaultValue column is selected only when default_value is not null, so
                // both default modes below need a non-null argument.
                string sql = string.Format("select {0},{1}{3} from [{2}]", value, description, table, default_value == null ? "" : ",U_DefaultValue");
                if (!string.IsNullOrEmpty(where))
                {
                    sql += string.Format(" where {0} ", where);
                }
                if (!string.IsNullOrEmpty(order))
                {
                    sql += string.Format(" order by {0}", order);
                }
                // The query runs before the item type is checked, so a non-combo item still costs
                // a round trip and then gets nothing.
                oRst.DoQuery(sql);
                // Stays -1 when no row matches, and then nothing is selected.
                int default_index = -1;
                //combobox
                if (item.Type == BoFormItemTypes.it_COMBO_BOX)
                {
                    SAPbouiCOM.ComboBox c = item.Specific as SAPbouiCOM.ComboBox;
                    if (clear_before)
                    {
                        // Removing by index from the last entry down keeps the lower indices valid
                        // while the list shrinks.
                        for (int i = c.ValidValues.Count - 1; i >= 0; i--)
                        {
                            c.ValidValues.Remove(i, BoSearchKey.psk_Index);
                        }
                    }
                    if (add_empty)
                    {
                        // This blank entry shifts every row's list index up by one, which the
                        // selection at the end allows for.
                        c.ValidValues.Add("", "");
                    }
                    for (int i = 0; i < oRst.RecordCount; i++)
                    {//get the default value
                        // An empty string, as opposed to null, means "select the row whose
                        // U_DefaultValue is Y". The last such row wins if several are flagged.
                        if (default_value == string.Empty)//If value as the default key
                        {
                            if (oRst.Fields.Item("U_DefaultValue").Value == "Y")
                            {
                                default_index = i;
                            }
                        }
                        else if (!string.IsNullOrEmpty(default_value))//If description as the default key
                        {
                            // Any other non-empty default is matched against the value column
                            // without regard to case. For example, "usd" matches a row whose code
                            // is USD. A later match overrides an earlier one.
                            if ( oRst.Fields.Item(value).Value.ToString().ToUpper() == default_value.ToUpper())
                            {
                                default_index = i;
                            }
                        }
                        // The value and description are read by column name, so both names must
                        // appear as result columns exactly as given.
                        string vl =  oRst.Fields.Item(value).Value;
                        string dl =  oRst.Fields.Item(description).Value ;
                        c.ValidValues.Add(vl, dl);
                        oRst.MoveNext();
                    }
                    if (IsNew)
                    {
                        // Adds a trailing "New" entry after the data rows; it does not affect
                        // default_index.
                        c.ValidValues.Add("New", "新建");
                    }
                    if (default_index >= 0)
                    {
                        // Turns the row index into a list index. With add_empty true and a match
                        // on the third row (i = 2), index 3 is selected, because index 0 is the
                        // blank entry.
                        c.Select(default_index + (add_empty ? 1 : 0), BoSearchKey.psk_Index);
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Unlike InitialItemComboBox, this never clears existing valid values, so calling it twice
        /// on one item appends duplicates. It also reads columns by position and rethrows any
        /// failure.
        /// </summary>
        internal static void ComboBox_InitialItem(SAPbobsCOM.Recordset Rst, SAPbouiCOM.Item item, string value, string description, string table, string order = null, string where = null, bool add_empty = true, bool IsNew = true)
        {
            try
            {
                // The table name is bracketed, and whatever follows is appended verbatim.
                string sql = string.Format("select {0},{1} from [{2}]", value, description, table);
                if (!string.IsNullOrEmpty(where))
                {
                    // The where text is inserted raw with no WHERE keyword, so callers pass it
                    // themselves (" Where U_Type = ..."). They can also pass an alias and JOIN
                    // clauses, as the transport-type branch of ComboBox_Main_Initial does.
                    sql += string.Format(" {0} ", where);
                }
                if (!string.IsNullOrEmpty(order))
                {
                    sql += string.Format(" order by {0}", order);
                }

                if (item.Type == BoFormItemTypes.it_COMBO_BOX)
                {
                    // The query runs only for combo box items, so other item types leave Rst
                    // untouched.
                    Rst.DoQuery(sql);
                    SAPbouiCOM.ComboBox c = item.Specific as SAPbouiCOM.ComboBox;
                    if (add_empty)
                    {
                        c.ValidValues.Add("", "");
                    }
                    for (int i = 0; i < Rst.RecordCount; i++)
                    {
                        // Columns are read by ordinal rather than by name, which lets qualified
                        // names such as "T4.Code" work as the value and description arguments.
                        string vl = Rst.Fields.Item(0).Value;
                        string dl = Rst.Fields.Item(1).Value;
                        c.ValidValues.Add(vl, dl);
                        Rst.MoveNext();
                    }
                    if (IsNew)
                    {
                        c.ValidValues.Add("New", "新建");
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Uses the oRst recordset reached from the class, the same one ComboBox_Main_SelectDefault
        /// uses for its transport queries. Each call therefore replaces that recordset's previous
        /// result.
        /// </summary>
        internal static string ComboBox_SelectDefault(string Field_Value, string Field_Description, string table, string default_value = "", string where = null)
        {
            try
            {
                // A non-empty default_value is returned unchanged without touching the database.
                // Only null or "" triggers the lookup of the flagged row.
                if (string.IsNullOrEmpty(default_value))
                {
                    // ISNULL treats rows with no flag as 'N', so only rows explicitly set to 'Y'
                    // qualify.
                    string sql = string.Format("SELECT {0},{1} FROM [{2}]  WHERE ISNULL(U_DefaultValue,N'N')=N'Y' ",
                        Field_Value,
                        Field_Description,
                        table);
                    if (!string.IsNullOrEmpty(where))
                    {
                        // The extra condition is joined with AND, so callers pass a bare predicate
                        // here, not a "Where ..." clause.
                        sql += string.Format(" AND {0} ", where);
                    }
                    oRst.DoQuery(sql);
                    if (oRst.RecordCount > 0)
                    {
                        // When several rows are flagged, only the first returned row is used, and
                        // its code is trimmed of spaces.
                        default_value = oRst.Fields.Item(Field_Value).Value.Trim();
                    }
                }

                // When no flagged row exists, the input comes back as it was, either null or "".
                return default_value;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #endregion
        /// <summary>
        /// Writes a default code into every field named in the map at the cargo data source's
        /// current row (Offset). Entries whose field has no case here still get an empty string
        /// written.
        /// </summary>
        internal static void ComboBox_Cargo_SelectDefault(SAPbouiCOM.Form CurrentForm, Dictionary<string, string> Cargo_ComboBoxUID_Field, string TableName_Cargo)
        {
            string value = string.Empty;
            string docCurrency = string.Empty;
            string gweight = string.Empty;

            // Throws from the DataSources collection if the form has no data source with this
            // table name, before any field is set.
            SAPbouiCOM.DBDataSource dbSource_Cargo = CurrentForm.DataSources.DBDataSources.Item(TableName_Cargo);

            foreach (KeyValuePair<string, string> kvp in Cargo_ComboBoxUID_Field)
            {
                switch (kvp.Value)
                {
                    case "U_CargoType":
                        value = ComboBox_SelectDefault("Code", "Name", "@PELVIVIO_FF_CATY");
                        break;
                    case "U_Currency":
                    case "U_TraCurrency":
                    case "U_ConCurrency":
                    case "U_InvoiceCurrency":
                        // The currency default is looked up once and reused for all four currency
                        // fields. If the lookup returns empty, it is repeated for the next
                        // currency field.
                        if (string.IsNullOrEmpty(docCurrency))
                        {
                            docCurrency = ComboBox_SelectDefault("DocCurrCod", "CurrName", "OCRN");
                        }
                        value = docCurrency;
                        break;
                    case "U_QuantityUnit":
                        // Passing default_value: null forces the flagged-row lookup, narrowed to
                        // units whose U_Type is 'Number'.
                        value = ComboBox_SelectDefault("Code", "Name", "@PELVIVIO_FF_OPRI", default_value: null, where: "U_Type = 'Number'");
                        break;
                    case "U_SuttleWeightUnit":
                    case "U_GrossWeightUnit":
                    case "U_BillingWeightUnit":
                    case "U_SingleWeightUnit":
                        // The same cache approach as currency: the four weight-unit fields share
                        // one lookup of the flagged 'Weight' unit.
                        if (string.IsNullOrEmpty(gweight))
                        {
                            gweight = ComboBox_SelectDefault("Code", "Name", "@PELVIVIO_FF_OPRI", default_value: null, where: "U_Type = 'Weight'");
                        }
                        value = gweight;
                        break;
                    case "U_VolumeUnit":
                        value = ComboBox_SelectDefault("Code", "Name", "@PELVIVIO_FF_OPRI", default_value: null, where: "U_Type = 'Volume'");
                        break;
                    case "U_SizeUnit":
                        value = ComboBox_SelectDefault("Code", "Name", "@PELVIVIO_FF_OPRI", default_value: null, where: "U_Type = 'Length'");
                        break;
                    case "U_PackForm":
                        value = ComboBox_SelectDefault("Code", "Name", "@PELVIVIO_FF_OPCT", "");
                        break;
                    default:
                        break;
                }
                // This runs for every map entry, including the default case, where value is still
                // the empty string reset at the end of the previous pass.
                dbSource_Cargo.SetValue(kvp.Value, dbSource_Cargo.Offset, value);
                // The reset stops one field's default from being written into a later field that
                // matches no case.
                value = string.Empty;
            }
        }

        /// <summary>
        /// Sets header field defaults at the main data source's current row. Unlike the cargo
        /// version, fields that match no case are left untouched.
        /// </summary>
        internal static void ComboBox_Main_SelectDefault(SAPbouiCOM.Form CurrentForm, string MainTableName, Dictionary<string, string> MainTable_ComboBoxUID_Field)
        {
            string modeOrder = string.Empty;//添加运输方式过滤

            // The checks run in sequence, so a later match overrides an earlier one. A TypeEx
            // containing both "_FF_" and "_SE_" ends as "Sea", and a TypeEx with none of the
            // markers leaves the filter empty.
            if (CurrentForm.TypeEx.Contains("_FF_")) {
                modeOrder = "Air";
            }
            if (CurrentForm.TypeEx.Contains("_SE_")) {
                modeOrder = "Sea";
            }
            if (CurrentForm.TypeEx.Contains("_LN_")) {
                modeOrder = "Land";
            }
            if (CurrentForm.TypeEx.Contains("_OR_")) {
                modeOrder = "Other";
            }

            string value = string.Empty;
            string docCurrency = string.Empty;
            string gweight = string.Empty;
            string sql = "";
            int userid = 0;
            SAPbouiCOM.DBDataSource dbSource_Main = CurrentForm.DataSources.DBDataSources.Item(MainTableName);
            foreach (KeyValuePair<string, string> kvp in MainTable_ComboBoxUID_Field)
            {
                string Field_Value;
                string Field_Description;
                string table;
                string order;
                string where;
                switch (kvp.Value)
                {
                    case "U_SalesMode":
                        value = ComboBox_SelectDefault("Code", "Name", "@PELVIVIO_FF_SALESMODE", "");
                        dbSource_Main.SetValue(kvp.Value, dbSource_Main.Offset, value);
                        break;
                    case "U_Currency":
                        value = ComboBox_SelectDefault("DocCurrCod", "CurrName", "OCRN", "");
                        dbSource_Main.SetValue(kvp.Value, dbSource_Main.Offset, value);
                        break;
                    case "U_TransportType":
                        //添加运输方式过滤
                        sql = string.Empty;
                        // UserSignature is the internal id of the user logged in to the DI API
                        // company. It is concatenated into the query as a number.
                        userid = SAPBoAddon.B1Addon.b.SBOCompany.UserSignature;
                        // This first query checks only whether the user's business type (employee
                        // record to business type to its detail lines) links to any transport mode
                        // at all.
                        sql = @"SElECT T4.Code
                                                        FROM OUSR T0
	                                                        INNER JOIN OHEM T1 ON T0.UserID = T1.UserID
	                                                        INNER JOIN [@PELVIVIO_OHEM] T2 ON T1.U_BusinessType = T2.Code
	                                                        INNER JOIN [@PELVIVIO_HEM1] T3 ON T2.Code = T3.Code
	                                                        INNER JOIN [@PELVIVIO_FF_OMOT] T4 ON T3.U_BusinessType = T4.Code
                                                        Where  T0.UserID = " + userid;
                        oRst.DoQuery(sql);
                        // With no linked modes, the default comes from the transport mode table's
                        // own U_DefaultValue flag, limited to the form's mode or to modes with no
                        // type.
                        if (oRst.RecordCount <= 0)
                        {
                            Field_Value = "Code";
                            Field_Description = "Name";
                            table = "@PELVIVIO_FF_OMOT";
                            order = null;
                            // For a sea form, the predicate becomes (U_Type='Sea' or U_Type IS
                            // NULL), and ComboBox_SelectDefault prefixes it with AND.
                            if (!string.IsNullOrEmpty(modeOrder))
                            {
                                where = string.Format("(U_Type='{0}' or U_Type IS NULL)", modeOrder);
                            }
                            else
                            {
                                where = null;
                            }
                            // order is null here and lands in the default_value parameter by
                            // position, so the flagged-row query always runs.
                            value = ComboBox_SelectDefault(Field_Value, Field_Description, table, order, where);
                        }
                        else
                        {
                            // With linked modes, the default is the linked mode whose detail line
                            // has U_IsDefault = 'Y'. The form-type mode filter is not applied in
                            // this branch.
                            sql = @"
                                    SElECT T4.Code
                                    FROM OUSR T0
	                                    INNER JOIN OHEM T1 ON T0.UserID = T1.UserID
	                                    INNER JOIN [@PELVIVIO_OHEM] T2 ON T1.U_BusinessType = T2.Code
	                                    INNER JOIN [@PELVIVIO_HEM1] T3 ON T2.Code = T3.Code
	                                    INNER JOIN [@PELVIVIO_FF_OMOT] T4 ON T3.U_BusinessType = T4.Code
                                    Where T3.U_IsDefault = 'Y' And T0.UserID = {0}
                                    ";
                            sql = string.Format(sql, userid);
                            oRst.DoQuery(sql);
                            // If none of the user's linked modes is marked default, value keeps
                            // the empty string from the previous reset, and that empty value is
                            // written.
                            if (oRst.RecordCount > 0)
                            {
                                value = oRst.Fields.Item(0).Value.ToString();
                            }
                        }
                        dbSource_Main.SetValue(kvp.Value, dbSource_Main.Offset, value);                                              
                        break;
                    case "U_QuantityUnit":
                        value = ComboBox_SelectDefault("Code", "Name", "@PELVIVIO_FF_OPRI", string.Empty, "U_Type = 'Number'");                        
                        dbSource_Main.SetValue(kvp.Value, dbSource_Main.Offset, value);                        
                        break;
                    case "U_GrossWeightUnit":
                    case "U_BillingWeightUnit":
                        // Gross and billing weight units share one lookup of the flagged 'Weight'
                        // unit within a single call.
                        if (string.IsNullOrEmpty(gweight))
                        {
                            gweight = ComboBox_SelectDefault("Code", "Name", "@PELVIVIO_FF_OPRI", string.Empty, "U_Type = 'Weight'");                            
                        }
                        value = gweight;
                        dbSource_Main.SetValue(kvp.Value, dbSource_Main.Offset, value);                        
                        break;
                    case "U_VolumeUnit":                                            
                        value = ComboBox_SelectDefault("Code", "Name", "@PELVIVIO_FF_OPRI", string.Empty, "U_Type = 'Volume'");                        
                        dbSource_Main.SetValue(kvp.Value, dbSource_Main.Offset, value);
                        break;
                    case "U_CargoValueUnit":                        
                        value = ComboBox_SelectDefault("DocCurrCod", "CurrName", "OCRN", "");                        
                        dbSource_Main.SetValue(kvp.Value, dbSource_Main.Offset, value);
                        break;
                    case "U_TrandeMethod":
                        value = ComboBox_SelectDefault("Code", "Name", "@PELVIVIO_FF_OTRM", "");
                        dbSource_Main.SetValue(kvp.Value, dbSource_Main.Offset, value);
                        break;
                    case "U_Bargain":
                        value = ComboBox_SelectDefault("Code", "Name", "@PELVIVIO_FF_BAMD", "");
                        dbSource_Main.SetValue(kvp.Value, dbSource_Main.Offset, value);
                        break;
                    default:
                        break;
                }
                // The reset makes each field start from empty, which the transport-type branch
                // relies on when no default row is found.
                value = string.Empty;
            }            
        }

        /// <summary>
        /// Fills each mapped combo box's list using the caller's recordset. It mirrors the fields
        /// handled by ComboBox_Main_SelectDefault, which only sets defaults, and adds a
        /// single-weight unit list. Lists are appended, not cleared.
        /// </summary>
        internal static void ComboBox_Main_Initial(SAPbobsCOM.Recordset oRst, SAPbouiCOM.Form CurrentForm, Dictionary<string, string> MainTable_ComboBoxUID_Field)
        {
            // The same override order as in ComboBox_Main_SelectDefault: the last matching marker
            // in TypeEx decides the mode.
            string modeOrder = string.Empty;//添加运输方式过滤
            if (CurrentForm.TypeEx.Contains("_FF_"))
            {
                modeOrder = "Air";
            }
            if (CurrentForm.TypeEx.Contains("_SE_"))
            {
                modeOrder = "Sea";
            }
            if (CurrentForm.TypeEx.Contains("_LN_"))
            {
                modeOrder = "Land";
            }
            if (CurrentForm.TypeEx.Contains("_OR_"))
            {
                modeOrder = "Other";
            }

            int userid = 0;
            foreach (KeyValuePair<string, string> kvp in MainTable_ComboBoxUID_Field)
            {
                switch (kvp.Value)
                {
                    case "U_SalesMode":
                        ComboBox_InitialItem(oRst, CurrentForm.Items.Item(kvp.Key), "Code", "Name", "@PELVIVIO_FF_SALESMODE");
                        break;
                    case "U_Currency":
                        ComboBox_InitialItem(oRst, CurrentForm.Items.Item(kvp.Key), "DocCurrCod", "CurrName", "OCRN");
                        break;
                    case "U_TransportType":
                        //添加运输方式过滤
                        userid = SAPBoAddon.B1Addon.b.SBOCompany.UserSignature;
                        string sql = @"SElECT T4.Code
                                                        FROM OUSR T0
	                                                        INNER JOIN OHEM T1 ON T0.UserID = T1.UserID
	                                                        INNER JOIN [@PELVIVIO_OHEM] T2 ON T1.U_BusinessType = T2.Code
	                                                        INNER JOIN [@PELVIVIO_HEM1] T3 ON T2.Code = T3.Code
	                                                        INNER JOIN [@PELVIVIO_FF_OMOT] T4 ON T3.U_BusinessType = T4.Code
                                                        Where  T0.UserID = " + userid;
                        // This probe shares oRst with the list builders below, which run their own
                        // query on it afterwards.
                        oRst.DoQuery(sql);
                        // No linked modes means the full transport mode table is offered, filtered
                        // by the form's mode when a marker was found. The list keeps the blank
                        // entry and gets no "New" entry.
                        if (oRst.RecordCount <= 0)
                        {
                            // The where text includes its own "Where" keyword because
                            // ComboBox_InitialItem appends it raw. For example, "Where
                            // U_Type='Air' or U_Type IS NULL".
                            ComboBox_InitialItem(oRst, CurrentForm.Items.Item(kvp.Key), "Code", "Name", "@PELVIVIO_FF_OMOT", null, !string.IsNullOrEmpty(modeOrder) ? string.Format("Where U_Type='{0}' or U_Type IS NULL", modeOrder) : null, true, false);
                        }
                        else
                        {
                            // The "where" argument carries the alias T0 and the joins. The
                            // resulting query reads "select T4.Code,T4.Name from [OUSR] T0 INNER
                            // JOIN ... Where T0.UserID = id", so only the user's linked modes are
                            // listed.
                            ComboBox_InitialItem(oRst, CurrentForm.Items.Item(kvp.Key), "T4.Code", "T4.Name", "OUSR",
                                null, string.Format(@" T0
	                                                                                                                                                                                                                    INNER JOIN OHEM T1 ON T0.UserID = T1.UserID
	                                                                                                                                                                                                                    INNER JOIN [@PELVIVIO_OHEM] T2 ON T1.U_BusinessType = T2.Code
	                                                                                                                                                                                                                    INNER JOIN [@PELVIVIO_HEM1] T3 ON T2.Code = T3.Code
	                                                                                                                                                                                                                    INNER JOIN [@PELVIVIO_FF_OMOT] T4 ON T3.U_BusinessType = T4.Code
                                                                                                                                                                                                                    Where T0.UserID ={0}                                                                                                                                                                                                                     
                                                                                                                                                                                                                    ", userid), true, false);
                        }
                        break;
                    case "U_QuantityUnit":
                        // The leading space and "Where" keyword are required here because
                        // ComboBox_InitialItem does not add either.
                        ComboBox_InitialItem(oRst, CurrentForm.Items.Item(kvp.Key), "Code", "Name", "@PELVIVIO_FF_OPRI", null, " Where U_Type = 'Number'");
                        break;
                    case "U_GrossWeightUnit":
                    case "U_BillingWeightUnit":
                    case "U_SingleWeightUnit":
                        // All three weight-unit fields get the same list of units whose U_Type is
                        // 'Weight', each with a blank and a "New" entry.
                        ComboBox_InitialItem(oRst, CurrentForm.Items.Item(kvp.Key), "Code", "Name", "@PELVIVIO_FF_OPRI", null, " Where U_Type = 'Weight'");
                        break;
                    case "U_VolumeUnit":
                        ComboBox_InitialItem(oRst, CurrentForm.Items.Item(kvp.Key), "Code", "Name", "@PELVIVIO_FF_OPRI", null, " Where U_Type = 'Volume'");
                        break;
                    case "U_CargoValueUnit":
                        // The cargo value unit reuses the currency table, so its list matches the
                        // U_Currency list.
                        ComboBox_InitialItem(oRst, CurrentForm.Items.Item(kvp.Key), "DocCurrCod", "CurrName", "OCRN");
                        break;
                    case "U_TrandeMethod":
                        ComboBox_InitialItem(oRst, CurrentForm.Items.Item(kvp.Key), "Code", "Name", "@PELVIVIO_FF_OTRM");
                        break;
                    case "U_Bargain":
                        ComboBox_InitialItem(oRst, CurrentForm.Items.Item(kvp.Key), "Code", "Name", "@PELVIVIO_FF_BAMD");
                        break;
                    default:
                        break;
                }
            }
        }
    }
}
