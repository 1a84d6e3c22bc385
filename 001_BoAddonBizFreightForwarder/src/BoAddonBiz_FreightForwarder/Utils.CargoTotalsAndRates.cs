/*
 * Helpers on the partial Utils class for cargo forms in an SAP Business One add-on. ValidMatrix
 * colours grid cells by whether their text fits the type of the bound database field.
 * GetRateByCurrency reads a month's exchange rate from ORTT, and asks the user what to do when
 * none exists. The MaterialSum overloads add detail-line cargo figures into the current header
 * record. SyncUnit copies a unit combo value from a sub data source to a main one, and the two
 * combo initialisers fill lists according to the field each item represents. Form-changing methods
 * freeze the form during their work and unfreeze it afterwards.
 */
using SAPbobsCOM;
using SAPbouiCOM;
using System;
using System.Collections.Generic;
using System.Linq;
using BoSAP = SAPbobsCOM;
namespace BoAddonBiz_FreightForwarder
{
    partial class Utils
    {
        #region Summary 自动验证明细表行
        /// <summary>
        /// Only the keys of mapping are used, as column UniqueIDs to check; its values are ignored.
        /// Each checked cell is validated by Utils.ValidTypeValue against the type of the dbds
        /// field that the column's DataBind.Alias names, so that alias must exist in dbds.
        /// </summary>
        internal static void ValidMatrix(SAPbouiCOM.Form form, SAPbouiCOM.DBDataSource dbds, Dictionary<string, string> mapping, string mtx_uid, int row, int regular_color, int warning_color)
        {
            Matrix mtx = form.Items.Item(mtx_uid).Specific as Matrix;
            // A row past the last visible row returns with nothing coloured. A row of zero or
            // below passes this check and means every visible row is checked; for example, row 0
            // with 3 visible rows checks rows 1, 2 and 3.
            if (mtx.VisualRowCount < row) return;

            List<int> actions = new List<int>();
            // The loop runs from 1 up to and including VisualRowCount, since grid rows start at 1
            // in the UI API.
            if (row <= 0) { for (int i = 1; i <= mtx.VisualRowCount; i++) actions.Add(i); }
            else actions.Add(row);

            foreach (int row_value in actions)
            {
                for (int i = 0; i < mtx.Columns.Count; i++)
                {
                    var column = mtx.Columns.Item(i);
                    if (mapping.ContainsKey(column.UniqueID))
                    {
                        // The cell control is read through dynamic so that any control type
                        // exposing a Value property can be checked here.
                        string validstr = ((dynamic)column.Cells.Item(row_value).Specific).Value.ToString().Trim();
                        var tpye = dbds.Fields.Item(column.DataBind.Alias).Type;
                        var valid = Utils.ValidTypeValue(tpye, validstr);
                        // SetCellBackColor takes the one-based row and the zero-based column index
                        // i from the loop, not the column UID.
                        mtx.CommonSetting.SetCellBackColor(row_value, i, valid ? regular_color : warning_color);
                    }
                }
            }
        }
        #endregion

        #region Summary 取币种汇率
        /// <summary>
        /// 取系统维护币种汇率表的汇率
        /// 如果没有汇率，提示选择默认汇率，或1默认
        /// </summary>
        /// <param name="currency">币种</param>
        /// <param name="DateOfGetRate">取汇率的的日期，如果不传，默认为当前系统日期</param>
        /// <returns>币种对应的汇率</returns>
        public static decimal GetRateByCurrency(string currency, string DateOfGetRate = null)
        {
            // A null or empty currency gives a rate of 0, while RMB or CNY in any letter case
            // gives 1 without querying.
            if (string.IsNullOrEmpty(currency)) return 0.0M;
            if (currency.ToUpper() == "RMB" || currency.ToUpper() == "CNY")
                return 1.0M;
            decimal value = 0.0M;
            // DateOfGetRate must be a string that Convert.ToDateTime can parse; null means the
            // current date.
            DateTime year = DateOfGetRate == null ? DateTime.Now : Convert.ToDateTime(DateOfGetRate);
            // s_year and e_year bound the month of the chosen date. For the 15th, adding 1 − 15
            // days gives the 1st of that month, and adding one month then subtracting 15 days
            // gives the last day of that month.
            var s_year = year.AddDays(1 - year.Day);
            var e_year = year.AddMonths(1).AddDays(-1 * year.Day);
            var boRecordset = SAPBoAddon.B1Addon.b.SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset) as BoSAP.Recordset;
            // Single quotes are doubled before the currency is placed inside the SQL string
            // literal.
            var safeCurrency = currency.Replace("'", "''");
            // Any rate dated within the month matches, and only the first returned row is read.
            // The query has no ordering, so it does not fix which day's rate that is.
            var query = string.Format("select Rate from ORTT where Currency = '{0}' and RateDate between '{1}' and '{2}' ", safeCurrency, s_year.ToString("yyyy-MM-dd"), e_year.ToString("yyyy-MM-dd"));
            boRecordset.DoQuery(query);
            // With no monthly rate, the message box offers the current rate (button 1) or a
            // default of 1 (button 2).
            if (boRecordset.RecordCount > 0)
                value = Convert.ToDecimal(boRecordset.Fields.Item("Rate").Value);
            else
                if (SAPBoAddon.B1Addon.b.SBOApp.MessageBox("系统中未维护ATD日期的币种汇率，请选择？", 1, "当前汇率", "默认为1", "") == 1)
                {
                    // The current-rate choice looks only at today's date on the database server;
                    // if no rate exists for today, value stays 0.
                    query = string.Format("select RateDate, Rate from ORTT where Currency = '{0}' and RateDate =Convert(Date,GetDate())", safeCurrency);
                    boRecordset.DoQuery(query);
                    if (boRecordset.RecordCount > 0)
                        value = Convert.ToDecimal(boRecordset.Fields.Item("Rate").Value);
                }
                else value = 1.0M;
            return value;
        }
        #endregion
        /// <summary>
        /// Each mapping entry has the form "headerField:detailField". Its detail field is summed
        /// over all rows of MaterialTableName and written to the header field. For example,
        /// "U_Quantity:U_Qty" with detail values 2 and 3.5 writes "5.5".
        /// </summary>
        public static void MaterialSum(Form form, string TableName, string MaterialTableName, string[] mapping)
        {
            try
            {
                form.Freeze(true);
                DBDataSource dbds = form.DataSources.DBDataSources.Item(TableName);
                DBDataSource dbds_material = form.DataSources.DBDataSources.Item(MaterialTableName);
                decimal totale;
                foreach (string s in mapping)
                {
                    // The total is reset for each mapping entry, so each header field receives
                    // only its own sum.
                    totale = 0.00M;
                    for (int j = 0; j < dbds_material.Size; j++)
                    {
                        // Every detail value must parse as a decimal; an empty or non-numeric
                        // value throws, and the form is unfrozen before the exception is rethrown.
                        totale = totale + decimal.Parse(dbds_material.GetValue(s.Split(':')[1], j).Trim());
                    }
                    // The sum is written at dbds.Offset, the header record currently positioned in
                    // the form.
                    dbds.SetValue(s.Split(':')[0], dbds.Offset, totale.ToString());
                }
                form.Freeze(false);
            }
            catch (Exception ex)
            {
                // Unfreezing in the catch block keeps the form from staying frozen after a parse
                // or data source failure.
                form.Freeze(false);
                throw ex;
            }
        }
        /// <summary>
        /// A fixed-field version of the overload above: quantity, gross weight, billing weight,
        /// volume and cargo value use the same field names in both tables. All five sums are built
        /// in one pass before any header field is written.
        /// </summary>
        public static void MaterialSum(Form form, string TableName, string MaterialTableName)
        {
            DBDataSource dbds, dbds_material;
            decimal totalq = 0.00M, totalgw = 0.00M, totalbw = 0.00M;
            decimal totalm = 0.00M, totalv = 0.00M;
            try
            {
                form.Freeze(true);
                dbds = form.DataSources.DBDataSources.Item(TableName);
                dbds_material = form.DataSources.DBDataSources.Item(MaterialTableName);
                for (int j = 0; j < dbds_material.Size; j++)
                {
                    // As in the other overload, a blank value throws and the form is unfrozen
                    // in the catch block.
                    totalq = totalq + decimal.Parse(dbds_material.GetValue("U_Quantity", j).Trim());
                    totalgw = totalgw + decimal.Parse(dbds_material.GetValue("U_GrossWeight", j).Trim());
                    totalbw = totalbw + decimal.Parse(dbds_material.GetValue("U_BillingWeight", j).Trim());
                    totalv = totalv + decimal.Parse(dbds_material.GetValue("U_Volume", j).Trim());
                    totalm = totalm + decimal.Parse(dbds_material.GetValue("U_CargoValue", j).Trim());
                }
                dbds.SetValue("U_Quantity", dbds.Offset, totalq.ToString());
                dbds.SetValue("U_GrossWeight", dbds.Offset, totalgw.ToString());
                dbds.SetValue("U_BillingWeight", dbds.Offset, totalbw.ToString());
                dbds.SetValue("U_Volume", dbds.Offset, totalv.ToString());
                dbds.SetValue("U_CargoValue", dbds.Offset, totalm.ToString());
                form.Freeze(false);
            }
            catch (Exception ex)
            {
                form.Freeze(false);
                throw ex;
            }
        }
        #region Summary 从子对象同步单位到主对象
        /// <summary>
        /// 从子对象同步单位到主对象
        /// </summary>
        /// <param name="itemUID">子对象的UID</param>
        /// <param name="sub">子对象的TableName</param>
        /// <param name="main">主对象的TableName</param>
        /// <param name="mapping">字段映射关系</param>
        internal static void SyncUnit(Form form, string itemUID, DBDataSource sub, DBDataSource main, string mapping = "U_QuantityUnit:U_QuantityUnit;U_GrossWeightUnit:U_GrossWeightUnit;U_BillingWeightUnit:U_BillingWeightUnit;U_InvoiceCurrency:U_CargoValueUnit;U_VolumeUnit:U_VolumeUnit")
        {
            // Nothing happens when mapping is null, when the item is not a combo box, or when the
            // combo is not bound to data. Mapping entries are "subField:mainField" pairs separated
            // by semicolons. In the default mapping, U_InvoiceCurrency feeds U_CargoValueUnit.
            if (mapping == null) return;
            if (form.Items.Item(itemUID).Type != BoFormItemTypes.it_COMBO_BOX) return;
            ComboBox cb = form.Items.Item(itemUID).Specific as ComboBox;
            if (!cb.DataBind.DataBound) return;
            string[] group = mapping.Split(';');
            // The entry whose first part equals the combo's bound alias is chosen. SingleOrDefault
            // throws if two entries share that alias, and returns null when none matches.
            var map = group.SingleOrDefault(s => s.Split(':')[0] == cb.DataBind.Alias);
            if (!string.IsNullOrEmpty(map))
                main.SetValue(map.Split(':')[1], 0, sub.GetValue(map.Split(':')[0], 0));
        }
        #endregion
        internal static void InitialCargoComboBox(SAPbobsCOM.Company company, SAPbouiCOM.Form form, Dictionary<string, string> Cargo_UID_Field)
        {
            form.Freeze(true);
            foreach (KeyValuePair<string, string> k in Cargo_UID_Field)
            {
                switch (k.Value)
                {
                    case "U_DangerPro":
                        InitialItemComboBox(company, form.Items.Item(k.Key), "U_DCCode", "U_DCName", "@PELVIVIO_FF_ODCM", "U_DCCode", null, null, true, true, true);
                        break;
                    case "U_CargoType":
                        InitialItemComboBox(company, form.Items.Item(k.Key), "Code", "Name", "@PELVIVIO_FF_CATY", "Code", null, null, true, true, true);
                        break;
                    case "U_Currency":
                    case "U_TraCurrency":
                    case "U_ConCurrency":
                    case "U_InvoiceCurrency":
                        InitialItemComboBox(company, form.Items.Item(k.Key), "DocCurrCod", "CurrName", "OCRN", "DocCurrCod", null, null, true, true, true);
                        break;
                    case "U_QuantityUnit":
                        // Here the filter is passed as a bare condition without the Where keyword,
                        // unlike the clauses passed to ComboBox_InitialItem below.
                        InitialItemComboBox(company, form.Items.Item(k.Key), "Code", "Name", "@PELVIVIO_FF_OPRI", null, string.Empty, "U_Type = 'Number'", true, true, true);
                        break;
                    case "U_SuttleWeightUnit":
                    case "U_GrossWeightUnit":
                    case "U_BillingWeightUnit":
                        InitialItemComboBox(company, form.Items.Item(k.Key), "Code", "Name", "@PELVIVIO_FF_OPRI", null, string.Empty, "U_Type = 'Weight'", true, true, true);
                        break;
                    case "U_VolumeUnit":
                        InitialItemComboBox(company, form.Items.Item(k.Key), "Code", "Name", "@PELVIVIO_FF_OPRI", null, string.Empty, "U_Type = 'Volume'", true, true, true);
                        break;
                    case "U_SizeUnit":
                        InitialItemComboBox(company, form.Items.Item(k.Key), "Code", "Name", "@PELVIVIO_FF_OPRI", null, string.Empty, "U_Type = 'Length'", true, true, true);
                        break;
                    case "U_PackForm":
                        InitialItemComboBox(company, form.Items.Item(k.Key), "Code", "Name", "@PELVIVIO_FF_OPCT", null, string.Empty, null, true, true, true);
                        break;
                    default:
                        break;
                }
            }
            form.Freeze(false);
        }
        /// <summary>
        /// Covers the same fields as InitialCargoComboBox, plus U_SingleWeightUnit among the weight
        /// units. It fills each combo through ComboBox_InitialItem using the caller's recordset,
        /// and filters are passed as complete Where clauses.
        /// </summary>
        internal static void ComboBox_Cargo_Initial(SAPbobsCOM.Recordset Rst, SAPbouiCOM.Form form, Dictionary<string, string> Cargo_UID_Field)
        {
            form.Freeze(true);
            foreach (KeyValuePair<string, string> k in Cargo_UID_Field)
            {
                switch (k.Value)
                {
                    case "U_DangerPro":
                        ComboBox_InitialItem(Rst, form.Items.Item(k.Key), "U_DCCode", "U_DCName", "@PELVIVIO_FF_ODCM", null, null, true, true);
                        break;
                    case "U_CargoType":
                        ComboBox_InitialItem(Rst, form.Items.Item(k.Key), "Code", "Name", "@PELVIVIO_FF_CATY", null, null, true, true);
                        break;
                    case "U_Currency":
                    case "U_TraCurrency":
                    case "U_ConCurrency":
                    case "U_InvoiceCurrency":
                        ComboBox_InitialItem(Rst, form.Items.Item(k.Key), "DocCurrCod", "CurrName", "OCRN", null, null, true, true);
                        break;
                    case "U_QuantityUnit":
                        ComboBox_InitialItem(Rst, form.Items.Item(k.Key), "Code", "Name", "@PELVIVIO_FF_OPRI", null, " Where U_Type = 'Number'", true, true);
                        break;
                    case "U_SuttleWeightUnit":
                    case "U_GrossWeightUnit":
                    case "U_BillingWeightUnit":
                    case "U_SingleWeightUnit":
                        ComboBox_InitialItem(Rst, form.Items.Item(k.Key), "Code", "Name", "@PELVIVIO_FF_OPRI", null, "Where U_Type = 'Weight'", true, true);
                        break;
                    case "U_VolumeUnit":
                        ComboBox_InitialItem(Rst, form.Items.Item(k.Key), "Code", "Name", "@PELVIVIO_FF_OPRI", null, "Where U_Type = 'Volume'", true, true);
                        break;
                    case "U_SizeUnit":
                        ComboBox_InitialItem(Rst, form.Items.Item(k.Key), "Code", "Name", "@PELVIVIO_FF_OPRI", null, "Where U_Type = 'Length'", true, true);
                        break;
                    case "U_PackForm":
                        ComboBox_InitialItem(Rst, form.Items.Item(k.Key), "Code", "Name", "@PELVIVIO_FF_OPCT", null, null, true, true);
                        break;
                    default:
                        break;
                }
            }
            // The form is unfrozen only after every listed combo has been filled.
            form.Freeze(false);
        }
    }
}
