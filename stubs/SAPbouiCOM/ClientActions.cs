// Stand-in for what the ERP client itself does: its own menus (the menu bar, the data menu 1280 and the
// parents the add-on names), the events it raises before and after each gesture (a before-event answered
// with BubbleEvent False cancels the gesture and its after-event), and what it does for a form of a
// user-defined object (UDO, registered in OUDO/UDO1): button "1" adds (next number from ONNM), updates
// or finds the record; menus 1281/1282 switch to find/add mode, 1288-1291 browse the records, 1292/1293
// add and delete matrix rows; FormDataEvent et_FORM_DATA_ADD/UPDATE/LOAD before and after. Its own
// system forms: the message window (198), business partner master data (134, menu 2561, the same for
// OCRD) and the parameter form of a report imported into it (4000, a menu of OCMN Type 'C': prints it).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace SAPbouiCOM
{
    internal static class ClientActions
    {
        private static Application App { get { return Application.Instance; } }

        /// <summary>The client's own menus: UID, caption, type, parent (null: the menu bar).</summary>
        internal static void ClientMenus(Menus bar)
        {
            var menus = new[]
            {
                new[] { "43520", "Modules", "P", null },
                new[] { "3328", "Administration", "P", "43520" },
                new[] { "43525", "Setup", "P", "3328" },
                new[] { "43521", "Authorizations", "P", "3328" },
                new[] { "43540", "Inventory", "P", "43520" },
                new[] { "11520", "Warehouse Setup", "P", "43540" },
                new[] { "43535", "Business Partners", "P", "43520" },
                new[] { "2561", "Business Partner Master Data", "S", "43535" },
                new[] { "512", "File", "P", null },
                new[] { "519", "Print Preview", "S", "512" },
                new[] { "520", "Print", "S", "512" },
                new[] { "1280", "Data", "P", null },
                new[] { "1281", "Find", "S", "1280" },
                new[] { "1282", "Add", "S", "1280" },
                new[] { "1283", "Remove", "S", "1280" },
                new[] { "1284", "Cancel", "S", "1280" },
                new[] { "1285", "Restore", "S", "1280" },
                new[] { "1286", "Close", "S", "1280" },
                new[] { "1287", "Duplicate", "S", "1280" },
                new[] { "1288", "Next Record", "S", "1280" },
                new[] { "1289", "Previous Record", "S", "1280" },
                new[] { "1290", "First Data Record", "S", "1280" },
                new[] { "1291", "Last Data Record", "S", "1280" },
                new[] { "1292", "Add Row", "S", "1280" },
                new[] { "1293", "Delete Row", "S", "1280" },
                new[] { "1294", "Duplicate Row", "S", "1280" },
                new[] { "1299", "Close Row", "S", "1280" },
                new[] { "4864", "Tools", "P", null },
                new[] { "5890", "Form Settings", "S", "4864" },
                new[] { "51200", "User-Defined Windows", "P", "4864" },
                new[] { "47616", "Default Forms", "P", "4864" },
                new[] { "43564", "Help", "P", null },
            };
            foreach (var m in menus)
            {
                var p = new MenuCreationParams { UniqueID = m[0], String = m[1], Type = m[2] == "P" ? BoMenuType.mt_POPUP : BoMenuType.mt_STRING };
                (m[3] == null ? bar : bar.Item(m[3]).SubMenus).AddEx(p);
            }
        }

        // ----- events -----

        private static ClientEvent NewEvent(Form f, BoEventTypes type, string item, string col, int row)
        {
            return new ClientEvent
            {
                BeforeAction = true,
                EventType = type,
                FormUID = f.UniqueID,
                FormTypeEx = f.TypeEx,
                FormTypeCount = f.TypeCount,
                FormMode = (int)f.Mode,
                ItemUID = item ?? string.Empty,
                ColUID = col ?? string.Empty,
                Row = row,
                ChooseFromListUID = string.Empty,
                MenuUID = string.Empty,
                ObjectKey = string.Empty,
                Type = f.BusinessObject.Type,
            };
        }

        /// <summary>Raises the before-event; if not cancelled, does the action and raises the after-event. False when cancelled or failed.</summary>
        private static bool Pair(Form f, ClientEvent e, Func<bool> action)
        {
            if (!App.RaiseItemEvent(e)) return false;
            bool ok = action == null || action();
            e = e.After(ok);
            e.FormMode = (int)f.Mode;
            App.RaiseItemEvent(e);
            return ok;
        }

        private static bool FormData(Form f, BoEventTypes type, string key, Func<bool> action)
        {
            var e = NewEvent(f, type, null, null, 0);
            e.ObjectKey = key;
            if (!App.RaiseFormDataEvent(e)) return false;
            bool ok = action();
            e = e.After(ok);
            e.ObjectKey = f.BusinessObject.Key;
            App.RaiseFormDataEvent(e);
            return ok;
        }

        // ----- forms -----

        /// <summary>Adds a loaded form to the client: et_FORM_LOAD before and after.</summary>
        internal static void OpenForm(Form f)
        {
            App.Forms.Entries.Put(f.UniqueID, f);
            var e = NewEvent(f, BoEventTypes.et_FORM_LOAD, null, null, 0);
            if (!App.RaiseItemEvent(e)) { App.Forms.Entries.List.RemoveAll(x => x.Value == f); throw new InvalidOperationException("Loading form " + f.UniqueID + " was cancelled."); }
            App.RaiseItemEvent(e.After(true));
        }

        /// <summary>
        /// The client's message window (system form 198) for a message of the company (OALR, its data cells in
        /// ALR3): matrix "6" with the row number column "#" and a column a data column (its title the column's
        /// name), a column whose cells link to an object being a link column of that object type.
        /// </summary>
        internal static void OpenMessage(int code)
        {
            var m = Db.Query("SELECT Subject, UserText FROM OALR WHERE Code = @p0", code);
            if (m.Rows.Count == 0) throw new ArgumentException("No message " + code + ".");
            var cells = Db.Query("SELECT Location, Line, ColName, Value, ObjType FROM ALR3 WHERE Code = @p0 ORDER BY Location, Line", code).Rows.Cast<System.Data.DataRow>().ToList();
            var xml = new System.Text.StringBuilder("<Application><forms><action type=\"add\"><form FormType=\"198\" uid=\"198_" + code + "_" + App.Forms.Entries.Count
                + "\" title=\"" + System.Security.SecurityElement.Escape(Db.Text(m.Rows[0][0])) + "\"><items><action type=\"add\"><item uid=\"6\" type=\"127\"><specific><columns><action type=\"add\"><column uid=\"0\" type=\"16\" title=\"#\"/>");
            var columns = cells.GroupBy(r => Convert.ToInt32(r["Location"])).OrderBy(g => g.Key).ToList();
            foreach (var c in columns)
            {
                string obj = c.Select(r => Db.Text(r["ObjType"])).FirstOrDefault(o => o != "" && o != "-1") ?? "";
                xml.Append("<column uid=\"C" + c.Key + "\" type=\"" + (obj != "" ? "116" : "16") + "\" title=\"" + System.Security.SecurityElement.Escape(Db.Text(c.First()["ColName"])) + "\">"
                    + (obj != "" ? "<ExtendedObject linkedObject=\"" + System.Security.SecurityElement.Escape(obj) + "\"/>" : string.Empty) + "</column>");
            }
            xml.Append("</action></columns></specific></item></action></items></form></action></forms></Application>");
            var doc = new System.Xml.XmlDocument();
            doc.LoadXml(xml.ToString());
            var f = FormXml.Read((System.Xml.XmlElement)doc.SelectSingleNode("//form"));
            f.IsSystem = true;
            var matrix = (Matrix)f.Items.Item("6").Specific;
            int lines = cells.Count == 0 ? 0 : cells.Max(r => Convert.ToInt32(r["Line"])) + 1;
            matrix.AddRow(lines);
            foreach (var r in cells) matrix.Columns.Item("C" + r["Location"]).SetCell(Convert.ToInt32(r["Line"]) + 1, Db.Text(r["Value"]));
            for (int i = 1; i <= lines; i++) matrix.Columns.Item("0").SetCell(i, i.ToString(CultureInfo.InvariantCulture));
            Console.WriteLine("[Message] " + Db.Text(m.Rows[0][0]) + ": " + Db.Text(m.Rows[0][1]));
            OpenForm(f);
        }

        private static int partnerForms;

        /// <summary>
        /// The client's business partner master data (system form 134, object 2 over OCRD, opened in find mode,
        /// browsed by "5" the partner's code): folders "General" (pane 1) and "Addresses" (pane 7); on pane 7
        /// matrix "69" lists the partner's address lines (CRD1: "20" the address name, "53" its type) and
        /// matrix "178" shows the chosen line ("1" name, "2".."6" its details, "43" type), beside the items
        /// "144" and "10001019" and the hidden "480002075". The address lines are shown, not edited here.
        /// </summary>
        private static void OpenPartner()
        {
            const string xml = "<form FormType=\"134\" uid=\"{0}\" title=\"Business Partner Master Data\" ObjectType=\"2\" mode=\"0\" pane=\"1\" width=\"700\" height=\"500\">"
                + "<datasources><dbdatasources><action type=\"add\"><datasource tablename=\"OCRD\"/><datasource tablename=\"CRD1\"/></action></dbdatasources></datasources>"
                + "<items><action type=\"add\">"
                + "<item uid=\"1\" type=\"4\" left=\"5\" top=\"470\" width=\"65\" height=\"20\"><specific caption=\"OK\"/></item>"
                + "<item uid=\"2\" type=\"4\" left=\"75\" top=\"470\" width=\"65\" height=\"20\"><specific caption=\"Cancel\"/></item>"
                + "<item uid=\"5\" type=\"16\" left=\"120\" top=\"10\" width=\"120\" height=\"15\"><specific><databind databound=\"1\" table=\"OCRD\" alias=\"CardCode\"/></specific></item>"
                + "<item uid=\"General\" type=\"99\" left=\"5\" top=\"100\" width=\"80\" height=\"20\"><specific caption=\"General\" pane=\"1\"/></item>"
                + "<item uid=\"Addresses\" type=\"99\" left=\"85\" top=\"100\" width=\"80\" height=\"20\"><specific caption=\"Addresses\" pane=\"7\"/></item>"
                + "<item uid=\"69\" type=\"127\" left=\"5\" top=\"130\" width=\"200\" height=\"200\" from_pane=\"7\" to_pane=\"7\"><specific><columns><action type=\"add\">"
                + "<column uid=\"20\" type=\"16\" title=\"Address\" editable=\"0\"><databind databound=\"1\" table=\"CRD1\" alias=\"Address\"/></column>"
                + "<column uid=\"53\" type=\"16\" title=\"Type\" editable=\"0\"><databind databound=\"1\" table=\"CRD1\" alias=\"AdresType\"/></column>"
                + "</action></columns></specific></item>"
                + "<item uid=\"178\" type=\"127\" left=\"215\" top=\"130\" width=\"450\" height=\"200\" from_pane=\"7\" to_pane=\"7\"><specific><columns><action type=\"add\">"
                + "<column uid=\"1\" type=\"16\" title=\"Address Name\" editable=\"0\"/><column uid=\"2\" type=\"16\" editable=\"0\"/><column uid=\"3\" type=\"16\" editable=\"0\"/>"
                + "<column uid=\"4\" type=\"16\" editable=\"0\"/><column uid=\"5\" type=\"16\" editable=\"0\"/><column uid=\"6\" type=\"16\" editable=\"0\"/><column uid=\"43\" type=\"16\" title=\"Type\" editable=\"0\"/>"
                + "</action></columns></specific></item>"
                + "<item uid=\"144\" type=\"8\" left=\"215\" top=\"340\" width=\"100\" height=\"15\" from_pane=\"7\" to_pane=\"7\"/>"
                + "<item uid=\"10001019\" type=\"8\" left=\"215\" top=\"360\" width=\"100\" height=\"15\" from_pane=\"7\" to_pane=\"7\"/>"
                + "<item uid=\"480002075\" type=\"8\" left=\"215\" top=\"380\" width=\"100\" height=\"15\" visible=\"0\" from_pane=\"7\" to_pane=\"7\"/>"
                + "</action></items><DataBrowser BrowseBy=\"5\"/></form>";
            var doc = new System.Xml.XmlDocument();
            doc.LoadXml(string.Format(xml, "F_134_" + (++partnerForms)));
            var f = FormXml.Read(doc.DocumentElement);
            f.IsSystem = true;
            OpenForm(f);
        }

        private static int reportForms;

        /// <summary>The parameter form of a report imported into the client: the document number "1000003", "1" prints, "2" cancels.</summary>
        private static void OpenReport(MenuItem menu)
        {
            const string xml = "<form FormType=\"4000\" uid=\"{0}\" title=\"{1}\" width=\"300\" height=\"120\"><items><action type=\"add\">"
                + "<item uid=\"1000003\" type=\"16\" left=\"120\" top=\"10\" width=\"120\" height=\"15\"/>"
                + "<item uid=\"1\" type=\"4\" left=\"5\" top=\"90\" width=\"65\" height=\"20\"><specific caption=\"OK\"/></item>"
                + "<item uid=\"2\" type=\"4\" left=\"75\" top=\"90\" width=\"65\" height=\"20\"><specific caption=\"Cancel\"/></item>"
                + "</action></items></form>";
            var doc = new System.Xml.XmlDocument();
            doc.LoadXml(string.Format(xml, "F_4000_" + (++reportForms), System.Security.SecurityElement.Escape(menu.String)));
            var f = FormXml.Read(doc.DocumentElement);
            f.IsSystem = true;
            OpenForm(f);
        }

        /// <summary>
        /// Prints the report of a parameter form: its layout, imported into the client, is Reports\(name).rpt in the
        /// client's folder; it logs on to the company database and takes the document number as its first parameter.
        /// </summary>
        private static bool PrintReport(Form f)
        {
            try
            {
                var report = new CrystalDecisions.CrystalReports.Engine.ReportDocument();
                // The layout is read from a file beside the program, whereas the real client keeps
                // an imported report layout in the company database.
                report.Load(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Reports", f.Title + ".rpt"));
                report.DataSourceConnections[0].SetConnection(string.Empty, Db.Company.DatabaseFile, string.Empty, string.Empty);
                if (report.ParameterFields.Count > 0) report.SetParameterValue(report.ParameterFields[0].Name, ((EditText)f.Items.Item("1000003").Specific).Value.Trim());
                report.PrintToPrinter(1, false, 0, 0);
                return true;
            }
            catch (Exception ex)
            {
                App.StatusBar.SetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error);
                return false;
            }
        }

        /// <summary>Form 134: matrix "178" shows the partner's address line at this row of matrix "69".</summary>
        private static void PartnerAddress(Form f, int row)
        {
            var lines = f.DataSources.DBDataSources.Item("CRD1");
            var m = (Matrix)f.Items.Item("178").Specific;
            m.Clear();
            if (row < 1 || row > lines.Size || lines.GetValue("Address", row - 1).Trim() == "") return;
            m.AddRow();
            // Only the address name and its type are filled in; columns 2 to 6 stay empty here,
            // whereas the real client shows the address's details in them.
            m.Columns.Item("1").SetCell(1, lines.GetValue("Address", row - 1));
            m.Columns.Item("43").SetCell(1, lines.GetValue("AdresType", row - 1));
        }

        internal static void CloseForm(Form f)
        {
            if (!App.Forms.Entries.List.Any(x => x.Value == f)) return;
            if (!Pair(f, NewEvent(f, BoEventTypes.et_FORM_CLOSE, null, null, 0), null)) return;
            Pair(f, NewEvent(f, BoEventTypes.et_FORM_UNLOAD, null, null, 0), () => { App.Forms.Entries.List.RemoveAll(x => x.Value == f); return true; });
        }

        // ----- menus -----

        internal static void ActivateMenu(string uid)
        {
            var m = App.Menus.Item(uid);
            if (m.Type == BoMenuType.mt_POPUP) return;
            var e = new ClientEvent { BeforeAction = true, MenuUID = uid, FormUID = string.Empty, ItemUID = string.Empty, ColUID = string.Empty };
            if (!App.RaiseMenuEvent(e)) return;
            bool ok = SystemMenu(uid);
            App.RaiseMenuEvent(e.After(ok));
        }

        /// <summary>What the client does for its own data menus on the active form.</summary>
        private static bool SystemMenu(string uid)
        {
            if (uid == "2561") { OpenPartner(); return true; }
            if (App.Menus.Item(uid).Report) { OpenReport(App.Menus.Item(uid)); return true; }
            var f = App.Forms.ActiveForm;
            if (f == null || f.TypeEx == "169") return true;
            switch (uid)
            {
                case "1281": return Clear(f, BoFormMode.fm_FIND_MODE);
                case "1282": return Clear(f, BoFormMode.fm_ADD_MODE);
                case "1288":
                case "1289":
                case "1290":
                case "1291": return Browse(f, uid);
                case "1292":
                case "1293":
                    var m = ActiveMatrix(f);
                    if (m == null) return true;
                    if (uid == "1292")
                    {
                        m.AddRow();
                        var line = m.Columns.Cast<Column>().FirstOrDefault(c => c.Bound && c.DataBind.Alias == "LineId");
                        if (line != null) line.SetCell(m.RowCount, (Enumerable.Range(1, m.RowCount).Select(r => { int l; return int.TryParse(line.Cell(r), out l) ? l : 0; }).Max() + 1).ToString(CultureInfo.InvariantCulture));
                        f.Changed(null);
                        return true;
                    }
                    int row = m.GetNextSelectedRow(0, BoOrderType.ot_RowOrder);
                    if (row < 0) row = m.GetCellFocus().rowIndex;
                    if (row >= 1 && row <= m.RowCount) { m.DeleteRow(row); f.Changed(null); }
                    return true;
            }
            // Every other data menu does nothing here and still reports success in the
            // after-event, unlike the real client, which acts on the active form for them. This
            // covers Remove, Cancel, Restore, Close, Duplicate, Duplicate Row and Close Row, and
            // Print and Print Preview unless the menu is a report.
            return true;
        }

        private static Matrix ActiveMatrix(Form f)
        {
            string uid = f.ActiveItem != "" && f.Items.Entries.Has(f.ActiveItem) && f.Items.Item(f.ActiveItem).Specific is Matrix ? f.ActiveItem : f.Settings.MatrixUID;
            if (string.IsNullOrEmpty(uid) || !f.Items.Entries.Has(uid)) return null;
            return f.Items.Item(uid).Specific as Matrix;
        }

        // ----- gestures on items -----

        /// <summary>A click: et_CLICK, then for a button, check box, option button, folder, matrix or grid cell et_ITEM_PRESSED with the client's action.</summary>
        internal static void ClickItem(Form f, Item item, string col, int row, int modifiers)
        {
            // a read-only grid's row header still selects rows
            if (!item.Enabled && !(item.Specific is Grid && col == "RowsHeader") || !item.Visible) throw new InvalidOperationException("Item " + item.UniqueID + " is disabled or hidden.");
            var e = NewEvent(f, BoEventTypes.et_CLICK, item.UniqueID, col, row);
            e.Modifiers = (BoModifiersEnum)modifiers;
            if (!Pair(f, e, () =>
            {
                // The active item changes here without et_GOT_FOCUS or et_LOST_FOCUS, whereas the
                // real client raises both when the focus moves to a clicked item.
                f.ActiveItem = item.UniqueID;
                var m = item.Specific as Matrix;
                if (m != null && row >= 1)
                {
                    int at = m.Columns.Entries.List.FindIndex(x => x.Key == col);
                    m.SetCellFocus(row, at);
                    // The first column is the row selector: a click selects the row (with Ctrl: adds or removes it).
                    bool ctrl = modifiers == (int)BoModifiersEnum.mt_CTRL;
                    if (at == 0) m.SelectRow(row, !(ctrl && m.IsRowSelected(row)), ctrl);
                    if (f.IsSystem && f.TypeEx == "134" && item.UniqueID == "69") PartnerAddress(f, row);
                }
                // A grid's row header selects the row (with Ctrl: adds or removes it).
                var g = item.Specific as Grid;
                if (g != null && col == "RowsHeader" && row >= 0)
                {
                    bool ctrl = modifiers == (int)BoModifiersEnum.mt_CTRL;
                    bool was = g.Rows.IsSelected(row);
                    if (!ctrl) g.Rows.SelectedRows.Clear();
                    if (ctrl && was) g.Rows.SelectedRows.Remove(row); else g.Rows.SelectedRows.Add(row);
                }
                return true;
            })) return;

            object spec = item.Specific;
            bool matrixCell = spec is Matrix && col != null && row >= 1;
            bool matrixCheck = matrixCell && ((Matrix)spec).Columns.Item(col).Type == BoFormItemTypes.it_CHECK_BOX;
            bool gridCell = spec is Grid && col != null && col != "RowsHeader" && row >= 0;
            bool gridCheck = gridCell && ((Grid)spec).Columns.Item(col).Type == BoGridColumnType.gct_CheckBox && ((Grid)spec).Columns.Item(col).Editable;
            if (!(spec is Button || spec is CheckBox || spec is OptionBtn || spec is Folder || matrixCell || gridCell)) return;

            bool close = false;
            Pair(f, NewEvent(f, BoEventTypes.et_ITEM_PRESSED, item.UniqueID, col, row), () =>
            {
                if (spec is CheckBox) ((CheckBox)spec).Checked = !((CheckBox)spec).Checked;
                else if (matrixCheck) { var c = (CheckBox)((Matrix)spec).Columns.Item(col).Cells.Item(row).Specific; c.Checked = !c.Checked; f.Changed(item); }
                else if (gridCheck) { var t = ((Grid)spec).DataTable; t.SetValue(col, row, Convert.ToString(t.GetValue(col, row)).Trim() == "Y" ? "N" : "Y"); }
                else if (spec is Matrix || spec is Grid) return true;
                else if (spec is OptionBtn) ((OptionBtn)spec).Selected = true;
                else if (spec is Folder) ((Folder)spec).Select();
                else if (item.UniqueID == "2") close = true;
                else if (item.UniqueID == "1") return PressOK(f, ref close);
                return true;
            });
            if (close) CloseForm(f);
        }

        internal static void DoubleClickItem(Form f, Item item, string col, int row)
        {
            Pair(f, NewEvent(f, BoEventTypes.et_DOUBLE_CLICK, item.UniqueID, col, row), null);
        }

        internal static void LinkPressed(Form f, Item item, string col, int row)
        {
            // Only the before- and after-event are raised. The real client also opens the form of
            // the linked object when nothing cancels the event, which this stub never does.
            Pair(f, NewEvent(f, BoEventTypes.et_MATRIX_LINK_PRESSED, item.UniqueID, col, row), null);
        }

        internal static void RightClick(Form f, Item item, string col, int row)
        {
            var e = NewEvent(f, BoEventTypes.et_RIGHT_CLICK, item.UniqueID, col, row);
            // The real client then shows its context menu; this stub raises only the two events
            // and shows no menu.
            if (!App.RaiseRightClickEvent(e)) return;
            App.RaiseRightClickEvent(e.After(true));
        }

        /// <summary>Typing a value into an edit text or a matrix cell: the value, then et_VALIDATE before and after.</summary>
        internal static void TypeValue(Form f, Item item, string col, int row, string value)
        {
            if (!item.Enabled) throw new InvalidOperationException("Item " + item.UniqueID + " is disabled.");
            var grid = item.Specific as Grid;
            if (grid != null && col != null)
            {
                // a grid cell: the value into its DataTable row, as the column's type
                if (!grid.Columns.Item(col).Editable) throw new InvalidOperationException("Grid " + item.UniqueID + " column " + col + " is not editable.");
                object v = Db.Value(value, grid.DataTable.Columns.Item(col).Type);
                f.ActiveItem = item.UniqueID;
                grid.DataTable.SetValue(col, row, v is DBNull ? null : v);
                var ge = NewEvent(f, BoEventTypes.et_VALIDATE, item.UniqueID, col, row);
                ge.ItemChanged = true;
                Pair(f, ge, null);
                return;
            }
            dynamic spec = Spec(item, col, row);
            if (spec is ComboBox) { SelectCombo(f, item, col, row, value); return; }
            if (!(spec is EditText)) throw new InvalidOperationException("Item " + item.UniqueID + (col != null ? " column " + col : string.Empty) + " takes no typed value.");
            f.ActiveItem = item.UniqueID;
            ((EditText)spec).Value = value;
            if (col != null) f.Changed(item);
            // The whole value is set at once and et_VALIDATE follows at once, with ItemChanged
            // true even when the same value is typed again. The real client raises et_KEY_DOWN for
            // each key, validates on leaving the field and sets ItemChanged only after a change.
            var e = NewEvent(f, BoEventTypes.et_VALIDATE, item.UniqueID, col, row);
            e.ItemChanged = true;
            Pair(f, e, null);
        }

        internal static void SelectCombo(Form f, Item item, string col, int row, string value)
        {
            if (!item.Enabled) throw new InvalidOperationException("Item " + item.UniqueID + " is disabled.");
            var combo = Spec(item, col, row) as ComboBox;
            if (combo == null) throw new InvalidOperationException("Item " + item.UniqueID + " is no combo box.");
            var vv = combo.ValidValues.Cast<ValidValue>().FirstOrDefault(v => v.Value == value) ?? combo.ValidValues.Find(value, BoSearchKey.psk_ByDescription);
            var e = NewEvent(f, BoEventTypes.et_COMBO_SELECT, item.UniqueID, col, row);
            e.ItemChanged = true;
            Pair(f, e, () => { combo.Select(vv.Value); if (col != null) f.Changed(item); return true; });
        }

        /// <summary>
        /// Choosing from a list: et_CHOOSE_FROM_LIST before; the rows of the list's object (its table) that
        /// meet its conditions and whose chosen field (the alias) equals key ("*": any) are the selected
        /// objects of the after-event (the first only, unless the list selects many).
        /// </summary>
        internal static void Choose(Form f, Item item, string col, int row, string key)
        {
            string cflUid = col == null ? ((EditText)item.Specific).ChooseFromListUID : ((Matrix)item.Specific).Columns.Item(col).ChooseFromListUID;
            string alias = col == null ? ((EditText)item.Specific).ChooseFromListAlias : ((Matrix)item.Specific).Columns.Item(col).ChooseFromListAlias;
            if (string.IsNullOrEmpty(cflUid)) throw new InvalidOperationException("Item " + item.UniqueID + " has no choose-from-list.");
            var cfl = f.ChooseFromLists.Item(cflUid);
            var e = NewEvent(f, BoEventTypes.et_CHOOSE_FROM_LIST, item.UniqueID, col, row);
            e.ChooseFromListUID = cflUid;
            // No list window opens: the stub picks the matching rows itself by the given key,
            // whereas the real client shows the list for the user to choose from.
            Pair(f, e, () =>
            {
                string table = ObjectTable(cfl.ObjectType);
                var args = new List<object>();
                string where = cfl.GetConditions().Where(args);
                if (key != "*")
                {
                    if (string.IsNullOrEmpty(alias)) alias = KeyField(table);
                    where = (where.Length > 0 ? "(" + where + ") AND " : string.Empty) + Db.Quote(alias) + " = @p" + args.Count;
                    args.Add(key);
                }
                var dt = new DataTable { UniqueID = cflUid };
                var rows = Db.Query("SELECT * FROM " + Db.Quote(table) + (where.Length > 0 ? " WHERE " + where : string.Empty), args.ToArray());
                foreach (System.Data.DataColumn c in rows.Columns) dt.Columns.Add(c.ColumnName, Db.TypeOf(c.DataType));
                foreach (System.Data.DataRow r in rows.Rows.Cast<System.Data.DataRow>().Take(cfl.MultiSelection ? int.MaxValue : 1))
                {
                    dt.Rows.Add();
                    for (int i = 0; i < rows.Columns.Count; i++) dt.SetValue(i, dt.Rows.Count - 1, SAPbobsCOM.Field.Plain(r[i], rows.Columns[i].DataType));
                }
                if (dt.Rows.Count == 0) App.StatusBar.SetText("No matching records found in " + table + ".", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning);
                e.SelectedObjects = dt.Rows.Count == 0 ? null : dt;
                return true;
            });
        }

        private static object Spec(Item item, string col, int row)
        {
            if (col == null) return item.Specific;
            var m = item.Specific as Matrix;
            if (m == null) throw new InvalidOperationException("Item " + item.UniqueID + " is no matrix.");
            return m.Columns.Item(col).Cells.Item(row).Specific;
        }

        // ----- forms of user-defined objects -----

        /// <summary>A UDO's tables as OUDO/UDO1 tell them.</summary>
        private sealed class Udo
        {
            internal string Code;
            internal string Header;
            internal bool Document;
            internal List<string> Lines = new List<string>();
            internal string KeyField;
            /// <summary>The order in which the records are browsed.</summary>
            internal string Order;
            /// <summary>The root of the object key's XML: (name)Params.</summary>
            internal string Params;
            /// <summary>The client's own object of a system form: its lines are shown, not written by the form.</summary>
            internal bool System;

            internal static Udo Of(Form f)
            {
                if (string.IsNullOrEmpty(f.BusinessObject.Type)) return null;
                // the business partner form (134): OCRD by CardCode in the order of DocEntry, its address lines CRD1
                if (f.IsSystem && f.BusinessObject.Type == "2")
                    return new Udo { Code = "2", Header = "OCRD", KeyField = "CardCode", Order = "DocEntry", Params = "BusinessPartner", System = true, Lines = { "CRD1" } };
                var o = Db.Query("SELECT TableName, TYPE FROM OUDO WHERE Code = @p0", f.BusinessObject.Type);
                if (o.Rows.Count == 0) return null;
                var u = new Udo { Code = f.BusinessObject.Type, Header = "@" + o.Rows[0][0], Document = Convert.ToString(o.Rows[0][1]).Trim() == "3" };
                u.KeyField = u.Order = u.Document ? "DocEntry" : "Code";
                u.Params = u.Code;
                foreach (global::System.Data.DataRow r in Db.Query("SELECT TableName FROM UDO1 WHERE Code = @p0", u.Code).Rows) u.Lines.Add("@" + r[0]);
                return u;
            }

            internal string ObjectKey(string key)
            {
                string tag = KeyField;
                return "<?xml version=\"1.0\" encoding=\"UTF-16\"?><" + Params + "Params><" + tag + ">" + global::System.Security.SecurityElement.Escape(key) + "</" + tag + "></" + Params + "Params>";
            }
        }

        private static string ObjectTable(string objectType)
        {
            var o = Db.Query("SELECT TableName FROM OUDO WHERE Code = @p0", objectType);
            if (o.Rows.Count > 0) return "@" + o.Rows[0][0];
            // Only these object types have a table here, and any other type that is not a UDO
            // throws, whereas the real client's choose-from-lists cover its other objects as well.
            switch (objectType)
            {
                case "2": return "OCRD";
                case "4": return "OITM";
                case "12": return "OUSR";
                case "15": return "ODLN";
                case "17": return "ORDR";
                case "22": return "OPOR";
                case "37": return "OCRN";
                case "129": return "OCRY";
                case "53": return "OSLP";
                case "171": return "OHEM";
            }
            throw new NotSupportedException("Object type " + objectType + " has no table in the client stand-in.");
        }

        private static string KeyField(string table)
        {
            var cols = Db.Query("SELECT * FROM " + Db.Quote(table) + " WHERE 1 = 0").Columns;
            foreach (var k in new[] { "Code", "CardCode", "ItemCode", "DocEntry", "USER_CODE", "empID", "SlpCode", "CurrCode" })
                if (cols.Contains(k)) return k;
            return cols[0].ColumnName;
        }

        /// <summary>Button "1": find, add or update by the form's mode; in OK mode it closes the form.</summary>
        private static bool PressOK(Form f, ref bool close)
        {
            if (f.IsSystem && f.TypeEx == "4000") return close = PrintReport(f);
            var udo = Udo.Of(f);
            switch (f.Mode)
            {
                case BoFormMode.fm_FIND_MODE: return udo == null || Find(f, udo);
                case BoFormMode.fm_ADD_MODE: return udo == null || Add(f, udo);
                case BoFormMode.fm_UPDATE_MODE:
                    if (udo == null) { f.Mode = BoFormMode.fm_OK_MODE; return true; }
                    return Update(f, udo);
                case BoFormMode.fm_OK_MODE: close = true; return true;
            }
            return true;
        }

        /// <summary>The matrices' rows into their data sources, as the client takes them on saving.</summary>
        private static void Flush(Form f)
        {
            foreach (Item i in f.Items) { var m = i.Specific as Matrix; if (m != null) m.FlushToDataSource(); }
        }

        private static DBDataSource Source(Form f, string table) { return f.DataSources.DBDataSources.Entries.Has(table) ? f.DataSources.DBDataSources.Item(table) : null; }

        private static bool Add(Form f, Udo udo)
        {
            var head = Source(f, udo.Header);
            if (head == null) throw new InvalidOperationException("Form " + f.UniqueID + " has no data source " + udo.Header + ".");
            Flush(f);
            string key = null;
            bool ok = FormData(f, BoEventTypes.et_FORM_DATA_ADD, string.Empty, () =>
            {
                try
                {
                    Db.Company.Atomically(() => key = Insert(f, udo, head));
                    f.BusinessObject.Key = udo.ObjectKey(key);
                    App.StatusBar.SetText("Operation completed successfully", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success);
                    return true;
                }
                catch (Exception ex)
                {
                    App.StatusBar.SetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error);
                    return false;
                }
            });
            if (ok) Clear(f, BoFormMode.fm_ADD_MODE);
            return ok;
        }

        private static string Insert(Form f, Udo udo, DBDataSource head)
        {
            var n = Db.Query("SELECT AutoKey FROM ONNM WHERE ObjectCode = @p0", udo.Code);
            int entry = n.Rows.Count > 0 && !(n.Rows[0][0] is DBNull) ? Convert.ToInt32(n.Rows[0][0]) : 1;
            if (n.Rows.Count == 0) Db.Execute("INSERT INTO ONNM (ObjectCode, AutoKey) VALUES (@p0, @p1)", udo.Code, entry + 1);
            else Db.Execute("UPDATE ONNM SET AutoKey = @p1 WHERE ObjectCode = @p0", udo.Code, entry + 1);

            string e = entry.ToString(CultureInfo.InvariantCulture);
            Put(head, "DocEntry", e);
            if (udo.Document && head.Fields.Has("DocNum") && Get(head, "DocNum").Trim() == "") Put(head, "DocNum", e);
            string key = udo.Document ? e : Get(head, "Code").Trim();
            if (key == "") throw new InvalidOperationException("Enter a code for " + udo.Code + ".");
            Stamp(head, head.Offset, udo, true);
            InsertRow(head, head.Offset);
            if (!udo.System) InsertLines(f, udo, key);
            return key;
        }

        private static void InsertLines(Form f, Udo udo, string key)
        {
            foreach (var t in udo.Lines)
            {
                var ds = Source(f, t);
                if (ds == null) continue;
                int next = Enumerable.Range(0, ds.Size).Select(r => { int l; return int.TryParse(ds.GetValue("LineId", r), out l) ? l : 0; }).DefaultIfEmpty(0).Max();
                for (int r = 0; r < ds.Size; r++)
                {
                    ds.SetValue(udo.KeyField, r, key);
                    int l;
                    if (!int.TryParse(ds.GetValue("LineId", r), out l) || l <= 0) ds.SetValue("LineId", r, (++next).ToString(CultureInfo.InvariantCulture));
                    if (ds.Fields.Has("VisOrder")) ds.SetValue("VisOrder", r, r.ToString(CultureInfo.InvariantCulture));
                    Stamp(ds, r, udo, true);
                    InsertRow(ds, r);
                }
            }
        }

        private static bool Update(Form f, Udo udo)
        {
            var head = Source(f, udo.Header);
            Flush(f);
            string key = Get(head, udo.KeyField).Trim();
            bool ok = FormData(f, BoEventTypes.et_FORM_DATA_UPDATE, udo.ObjectKey(key), () =>
            {
                try
                {
                    Db.Company.Atomically(() =>
                    {
                        Stamp(head, head.Offset, udo, false);
                        var cols = Enumerable.Range(0, head.Fields.Count).Select(i => head.Fields.Item(i)).Where(x => !string.Equals(x.Name, udo.KeyField, StringComparison.OrdinalIgnoreCase)).ToList();
                        var args = cols.Select(x => FieldValue(head, x, head.Offset)).ToList();
                        args.Add(key);
                        if (Db.Execute("UPDATE " + Db.Quote(udo.Header) + " SET " + string.Join(", ", cols.Select((x, i) => Db.Quote(x.Name) + " = @p" + i)) + " WHERE " + Db.Quote(udo.KeyField) + " = @p" + cols.Count, args.ToArray()) == 0)
                            throw new InvalidOperationException("No matching records found");
                        if (udo.System) return;
                        foreach (var t in udo.Lines)
                            if (Source(f, t) != null) Db.Execute("DELETE FROM " + Db.Quote(t) + " WHERE " + Db.Quote(udo.KeyField) + " = @p0", key);
                        InsertLines(f, udo, key);
                    });
                    f.Mode = BoFormMode.fm_OK_MODE;
                    App.StatusBar.SetText("Operation completed successfully", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success);
                    return true;
                }
                catch (Exception ex)
                {
                    App.StatusBar.SetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error);
                    return false;
                }
            });
            return ok;
        }

        /// <summary>Find mode: the first record whose header fields equal the values entered in the form's items (* as wildcard).</summary>
        private static bool Find(Form f, Udo udo)
        {
            var head = Source(f, udo.Header);
            var where = new List<string>();
            var args = new List<object>();
            foreach (Item i in f.Items)
            {
                var vs = i.Specific as ValueSpecific;
                if (vs == null || !(vs is EditText || vs is ComboBox) || !vs.DataBind.DataBound || vs.DataBind.TableName != udo.Header) continue;
                string v = ((dynamic)vs).Value.Trim();
                if (v == "") continue;
                if (v.Contains("*")) { where.Add(Db.Quote(vs.DataBind.Alias) + " LIKE @p" + args.Count); args.Add(v.Replace("*", "%")); }
                else { where.Add(Db.Quote(vs.DataBind.Alias) + " = @p" + args.Count); args.Add(Db.Value(v, head.Fields.Item(vs.DataBind.Alias).Type)); }
            }
            var keys = Db.Query("SELECT " + Db.Quote(udo.KeyField) + " FROM " + Db.Quote(udo.Header) + (where.Count > 0 ? " WHERE " + string.Join(" AND ", where) : string.Empty)
                + " ORDER BY " + Db.Quote(udo.KeyField), args.ToArray());
            if (keys.Rows.Count == 0)
            {
                App.StatusBar.SetText("No matching records found", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning);
                return false;
            }
            // When several records match, the first by key is loaded; the real client instead
            // shows a list of the matching records to choose from.
            return Load(f, udo, Db.Text(keys.Rows[0][0]));
        }

        /// <summary>Menus 1288-1291: the next, previous, first or last record by key (round at the ends).</summary>
        private static bool Browse(Form f, string menu)
        {
            var udo = Udo.Of(f);
            if (udo == null) return true;
            var keys = Db.Query("SELECT " + Db.Quote(udo.KeyField) + " FROM " + Db.Quote(udo.Header) + " ORDER BY " + Db.Quote(udo.Order)).Rows.Cast<System.Data.DataRow>().Select(r => Db.Text(r[0])).ToList();
            if (keys.Count == 0) { App.StatusBar.SetText("No records found", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning); return false; }
            var head = Source(f, udo.Header);
            int at = f.Mode == BoFormMode.fm_OK_MODE || f.Mode == BoFormMode.fm_UPDATE_MODE ? keys.IndexOf(Get(head, udo.KeyField).Trim()) : -1;
            int to;
            switch (menu)
            {
                case "1288": to = at < 0 ? 0 : (at + 1) % keys.Count; break;
                case "1289": to = at < 0 ? keys.Count - 1 : (at - 1 + keys.Count) % keys.Count; break;
                case "1290": to = 0; break;
                default: to = keys.Count - 1; break;
            }
            return Load(f, udo, keys[to]);
        }

        /// <summary>Shows a record: et_FORM_DATA_LOAD before and after; the form in OK mode.</summary>
        private static bool Load(Form f, Udo udo, string key)
        {
            return FormData(f, BoEventTypes.et_FORM_DATA_LOAD, udo.ObjectKey(key), () =>
            {
                var conds = new Conditions();
                var c = conds.Add();
                c.Alias = udo.KeyField;
                c.CondVal = key;
                foreach (var t in new[] { udo.Header }.Concat(udo.Lines))
                {
                    var ds = Source(f, t);
                    if (ds != null) ds.Query(conds);
                }
                foreach (Item i in f.Items) { var m = i.Specific as Matrix; if (m != null && m.Source != null && udo.Lines.Contains(m.Source.TableName)) m.LoadFromDataSource(); }
                if (f.IsSystem && f.TypeEx == "134") PartnerAddress(f, 1);
                f.BusinessObject.Key = udo.ObjectKey(key);
                f.Mode = BoFormMode.fm_OK_MODE;
                return true;
            });
        }

        /// <summary>A new record (add mode) or an empty one to find by (find mode).</summary>
        private static bool Clear(Form f, BoFormMode mode)
        {
            if (string.IsNullOrEmpty(f.BusinessObject.Type)) return true;
            if (f.Mode == mode) ClearData(f, mode == BoFormMode.fm_FIND_MODE);
            f.Mode = mode;
            return true;
        }

        /// <summary>Empties a UDO form: each DB data source one new record (to find by: no defaults), its matrices no rows.</summary>
        internal static void ClearData(Form f, bool find = false)
        {
            if (string.IsNullOrEmpty(f.BusinessObject.Type)) return;
            foreach (DBDataSource ds in f.DataSources.DBDataSources) { ds.Clear(); ds.InsertRecord(0); if (find) ds.Blank(0); }
            foreach (Item i in f.Items) { var m = i.Specific as Matrix; if (m != null && m.Source != null) m.Clear(); }
            f.BusinessObject.Key = string.Empty;
        }

        private static string Get(DBDataSource ds, string field) { return ds.Fields.Has(field) ? ds.GetValue(field, ds.Offset) : string.Empty; }
        private static void Put(DBDataSource ds, string field, string value) { if (ds.Fields.Has(field)) ds.SetValue(field, ds.Offset, value); }

        /// <summary>The columns the client fills in: object, user, creation or update date and time.</summary>
        private static void Stamp(DBDataSource ds, int row, Udo udo, bool create)
        {
            var now = DateTime.Now;
            var values = new Dictionary<string, string>
            {
                { "Object", udo.Code },
                { "UserSign", Db.Company.UserSignature.ToString(CultureInfo.InvariantCulture) },
                { create ? "CreateDate" : "UpdateDate", now.ToString("yyyyMMdd", CultureInfo.InvariantCulture) },
                { create ? "CreateTime" : "UpdateTime", now.ToString("HHmm", CultureInfo.InvariantCulture) },
            };
            foreach (var v in values)
                if (ds.Fields.Has(v.Key) && (v.Key != "UserSign" || ds.GetValue(v.Key, row).Trim() == "")) ds.SetValue(v.Key, row, v.Value);
        }

        /// <summary>Inserts a record of a data source; empty fields are left to the table's defaults.</summary>
        private static void InsertRow(DBDataSource ds, int row)
        {
            var cols = Enumerable.Range(0, ds.Fields.Count).Select(i => ds.Fields.Item(i)).Where(x => ds.GetValue(x.Name, row).Trim() != "").ToList();
            Db.Execute("INSERT INTO " + Db.Quote(ds.TableName) + " (" + string.Join(", ", cols.Select(x => Db.Quote(x.Name))) + ") VALUES (" + string.Join(", ", cols.Select((x, i) => "@p" + i)) + ")",
                cols.Select(x => FieldValue(ds, x, row)).ToArray());
        }

        /// <summary>A record's field as the value its column takes; a text that is no number in a numeric field is refused, naming the field.</summary>
        private static object FieldValue(DBDataSource ds, Field x, int row)
        {
            string text = ds.GetValue(x.Name, row);
            try
            {
                return Db.Value(text, x.Type);
            }
            catch (FormatException)
            {
                throw new FormatException("[" + ds.TableName + "." + x.Name + "] '" + text.Trim() + "' is not a valid value for a field of type " + x.Type.ToString().Substring(3) + ".");
            }
        }
    }
}
