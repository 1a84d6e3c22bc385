// Stand-in for the ERP client's user: gestures read from standard input, one command a line, run on
// the add-on's UI thread (the thread that took the Application, once it runs its message loop with
// System.Windows.Forms.Application.Run). The end of input (or "quit") is the client shutting down: it
// raises AppEvent aet_ShutDown and ends the message loop.
//
// Commands (items by UID; matrix rows from 1, grid rows from 0; a value is the rest of the line):
//   menus                                print the client's menus (UID and caption, as a tree)
//   menu <menuUID>                       choose a menu (MenuEvent before/after; 1281 find, 1282 add,
//                                        1288-1291 browse records, 1292/1293 add/delete matrix row)
//   form                                 print the active form: mode, items and their values, matrix
//                                        and grid rows
//   forms                                list the open forms
//   activate <formUID>                   make an open form the active one
//   set <item> <value>                   type a value into an edit text (et_VALIDATE before/after);
//                                        a combo box is selected by value or description instead
//   cell <matrix> <column> <row> <value> type a value into a matrix cell (et_VALIDATE); also a grid's cell
//                                        (its DataTable row, as the column's type) when the column is editable
//   select <combo> <value>               select a combo box value (et_COMBO_SELECT)
//   select <matrix> <column> <row> <value>
//   click <item>                         click an item (et_CLICK; a button, check box, option button
//                                        or folder also et_ITEM_PRESSED; button "1" adds, updates or
//                                        finds the record by the form's mode, "2" closes the form)
//   clickcell <item> <column> <row> [ctrl|shift]  click a matrix or grid cell (a matrix's first column selects
//                                        the row, with ctrl adds or removes it; so does a grid's column
//                                        RowsHeader; a grid's editable check-box column toggles Y/N)
//   dblclick <item> [<column> <row>]     double-click an item or a cell (et_DOUBLE_CLICK)
//   link <matrix> <column> <row>         press a matrix cell's link arrow (et_MATRIX_LINK_PRESSED)
//   rclick <item> [<column> <row>]       right-click (RightClickEvent)
//   choose <item> [<column> <row>] <key> choose from the item's list the record whose list field
//                                        equals key ("*": the first that meets the list's conditions)
//                                        (et_CHOOSE_FROM_LIST before/after with the selected objects)
//   close                                close the active form (et_FORM_CLOSE, et_FORM_UNLOAD)
//   answer <button>                      press this button (1-3) in the next message box (else: its default)
//   message <code>                       open a received message (system form 198: its data lines in matrix
//                                        "6", a column a data column, linked columns with their object)
//   quit                                 shut the client down (as at the end of input)
// Lines that are empty or start with # are skipped. An error is printed as "[Error] ..." and the next
// command runs.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;

namespace SAPbouiCOM
{
    internal static class Commands
    {
        private static bool started;
        private static System.Windows.Forms.Control ui;

        /// <summary>Reads standard input once the calling (UI) thread runs its message loop; each line runs on that thread.</summary>
        internal static void Start()
        {
            if (started) return;
            started = true;
            System.Windows.Forms.Application.Idle += Read;
        }

        private static void Read(object sender, EventArgs e)
        {
            System.Windows.Forms.Application.Idle -= Read;
            ui = new System.Windows.Forms.Control();
            ui.CreateControl();
            var handle = ui.Handle;
            var input = Console.In;
            var reader = new Thread(() =>
            {
                string line;
                while ((line = input.ReadLine()) != null)
                {
                    lines.Enqueue(line);
                    ui.BeginInvoke(new Action(Pump));
                }
                lines.Enqueue(null);
                ui.BeginInvoke(new Action(Pump));
            }) { IsBackground = true, Name = "client input" };
            reader.Start();
        }

        private static readonly System.Collections.Concurrent.ConcurrentQueue<string> lines = new System.Collections.Concurrent.ConcurrentQueue<string>();
        private static bool pumping;

        /// <summary>Runs the queued lines in their order, one at a time, even when a command pumps messages.</summary>
        private static void Pump()
        {
            if (pumping) return;
            pumping = true;
            string line;
            while (lines.TryDequeue(out line))
            {
                if (line == null) ShutDown();
                else Run(line);
            }
            pumping = false;
        }

        private static bool down;

        /// <summary>The client shuts down: aet_ShutDown, then the add-on's message loop ends.</summary>
        private static void ShutDown()
        {
            if (down) return;
            down = true;
            Console.WriteLine("[Client] shutting down");
            Application.Instance.RaiseAppEvent(BoAppEventTypes.aet_ShutDown);
            System.Windows.Forms.Application.Exit();
        }

        private static void Run(string line)
        {
            if (down) return;
            line = line.Trim();
            if (line.Length == 0 || line.StartsWith("#")) return;
            Console.WriteLine("> " + line);
            try
            {
                Execute(line);
            }
            catch (Exception ex)
            {
                while (ex.InnerException != null && ex is System.Reflection.TargetInvocationException) ex = ex.InnerException;
                Console.WriteLine("[Error] " + ex.Message);
            }
        }

        private static void Execute(string line)
        {
            var app = Application.Instance;
            string[] w = line.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
            string verb = w[0].ToLowerInvariant();
            Func<int, string> rest = n => Rest(line, n);
            switch (verb)
            {
                case "quit": ShutDown(); return;
                case "menus": PrintMenus(app.Menus, ""); return;
                case "menu": Need(w, 2); app.ActivateMenuItem(w[1]); return;
                case "forms":
                    foreach (Form f in app.Forms) Console.WriteLine("[Form] " + f.UniqueID + " (" + f.TypeEx + ") \"" + f.Title + "\"" + (f == app.Forms.ActiveForm ? " active" : string.Empty));
                    return;
                case "form": PrintForm(Active()); return;
                case "activate": Need(w, 2); app.Forms.Item(w[1]).Select(); return;
                case "close": Active().Close(); return;
                case "answer": Need(w, 2); app.Answer = Row(w[1]); return;
                case "message": Need(w, 2); ClientActions.OpenMessage(Row(w[1])); return;
            }

            if (!new[] { "set", "cell", "select", "click", "clickcell", "dblclick", "link", "rclick", "choose" }.Contains(verb))
                throw new ArgumentException("Unknown command '" + w[0] + "'.");
            var form = Active();
            Need(w, 2);
            var item = form.Items.Item(w[1]);
            switch (verb)
            {
                case "set": ClientActions.TypeValue(form, item, null, 0, rest(2)); return;
                case "cell": Need(w, 4); ClientActions.TypeValue(form, item, w[2], Row(w[3]), rest(4)); return;
                case "select":
                    if (item.Specific is Matrix) { Need(w, 4); ClientActions.SelectCombo(form, item, w[2], Row(w[3]), rest(4)); }
                    else ClientActions.SelectCombo(form, item, null, 0, rest(2));
                    return;
                case "click": ClientActions.ClickItem(form, item, null, 0, 0); return;
                case "clickcell":
                    Need(w, 4);
                    int mods = w.Length > 4 ? (w[4].ToLowerInvariant() == "ctrl" ? (int)BoModifiersEnum.mt_CTRL : w[4].ToLowerInvariant() == "shift" ? (int)BoModifiersEnum.mt_SHIFT : 0) : 0;
                    ClientActions.ClickItem(form, item, w[2], Row(w[3]), mods);
                    return;
                case "dblclick": ClientActions.DoubleClickItem(form, item, w.Length > 3 ? w[2] : null, w.Length > 3 ? Row(w[3]) : 0); return;
                case "link": Need(w, 4); ClientActions.LinkPressed(form, item, w[2], Row(w[3])); return;
                case "rclick": ClientActions.RightClick(form, item, w.Length > 3 ? w[2] : null, w.Length > 3 ? Row(w[3]) : 0); return;
                case "choose":
                    Need(w, 3);
                    if (w.Length >= 5) ClientActions.Choose(form, item, w[2], Row(w[3]), rest(4));
                    else ClientActions.Choose(form, item, null, 0, rest(2));
                    return;
            }
        }

        private static Form Active()
        {
            var f = Application.Instance.Forms.ActiveForm;
            if (f == null || f.TypeEx == "169") throw new InvalidOperationException("No form is open.");
            return f;
        }

        private static void Need(string[] w, int n) { if (w.Length < n) throw new ArgumentException("Too few arguments for '" + w[0] + "'."); }

        private static int Row(string s) { return int.Parse(s, System.Globalization.CultureInfo.InvariantCulture); }

        /// <summary>The line after its first n words, as typed.</summary>
        private static string Rest(string line, int n)
        {
            int at = 0;
            for (int i = 0; i < n; i++)
            {
                while (at < line.Length && char.IsWhiteSpace(line[at])) at++;
                while (at < line.Length && !char.IsWhiteSpace(line[at])) at++;
            }
            if (at < line.Length) at++;
            return at >= line.Length ? string.Empty : line.Substring(at);
        }

        private static void PrintMenus(Menus menus, string indent)
        {
            foreach (var m in menus.List)
            {
                Console.WriteLine("[Menu] " + indent + m.UID + " " + m.String + (m.Type == BoMenuType.mt_POPUP ? " >" : string.Empty));
                PrintMenus(m.SubMenus, indent + "  ");
            }
        }

        internal static void PrintForm(Form f)
        {
            Console.WriteLine("[Form] " + f.UniqueID + " (" + f.TypeEx + ") \"" + f.Title + "\" mode=" + f.Mode.ToString().Substring(3) + " pane=" + f.PaneLevel
                + (f.BusinessObject.Type != "" ? " object=" + f.BusinessObject.Type : string.Empty));
            foreach (Item i in f.Items)
            {
                string flags = (i.Enabled ? string.Empty : " disabled") + (i.Visible ? string.Empty : " hidden");
                object s = i.Specific;
                string text;
                if (s is Matrix) text = "matrix, " + ((Matrix)s).RowCount + " rows";
                else if (s is Grid) text = "grid, " + ((Grid)s).Rows.Count + " rows";
                else if (s is CheckBox) text = ((CheckBox)s).Checked ? "[x] " + ((CheckBox)s).Caption : "[ ] " + ((CheckBox)s).Caption;
                else if (s is OptionBtn) text = (((OptionBtn)s).Selected ? "(o) " : "( ) ") + ((OptionBtn)s).Caption;
                else if (s is ComboBox) { var c = (ComboBox)s; text = "= \"" + c.Value.TrimEnd() + "\"" + (c.Selected != null ? " " + c.Selected.Description : string.Empty) + " {" + string.Join(", ", c.ValidValues.Cast<ValidValue>().Select(v => v.Value)) + "}"; }
                else if (s is EditText) text = "= \"" + ((EditText)s).Value.TrimEnd() + "\"";
                else if (s is StaticText) text = "\"" + ((StaticText)s).Caption + "\"";
                else if (s is Button) text = "[" + ((Button)s).Caption + "]";
                else if (s is Folder) text = "folder \"" + ((Folder)s).Caption + "\"";
                else text = string.Empty;
                Console.WriteLine("  " + i.UniqueID + " " + i.Type.ToString().Substring(3) + " " + text + flags);
                var m = s as Matrix;
                if (m != null)
                {
                    var cols = m.Columns.Cast<Column>().ToList();
                    Console.WriteLine("    columns: " + string.Join(" | ", cols.Select(c => c.UniqueID + (c.Title != "" ? " \"" + c.Title + "\"" : string.Empty))));
                    for (int r = 1; r <= m.RowCount; r++)
                        Console.WriteLine("    row " + r + ": " + string.Join(" | ", cols.Select(c => c.Cell(r).TrimEnd())));
                }
                var g = s as Grid;
                if (g != null && g.DataTable != null)
                {
                    var dt = g.DataTable;
                    Console.WriteLine("    columns: " + string.Join(" | ", dt.Columns.List.Select(c => c.Name)));
                    for (int r = 0; r < dt.Rows.Count; r++)
                        Console.WriteLine("    row " + r + (g.Rows.IsSelected(r) ? "*" : string.Empty) + ": " + string.Join(" | ", dt.Columns.List.Select(c => Convert.ToString(c.Cells.Item(r).Value, System.Globalization.CultureInfo.InvariantCulture))));
                }
            }
        }
    }
}
