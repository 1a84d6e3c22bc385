// Stand-in for the ERP client's UI API: forms, their items and the items' specifics (edit texts, combo
// boxes, check boxes, option buttons, buttons, folders, static texts, linked buttons), menus and choose-
// from-lists. A bound specific shows and keeps its value in its data source (a DBDataSource field at the
// source's Offset, a UserDataSource, or a DataTable cell at Rows.Offset), as the client does. Forms come
// from form XML (FormXml.cs); what the client does on a user's gesture is in ClientActions.cs.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace SAPbouiCOM
{
    /// <summary>The members of a form beyond 001's own declaration (001_.../SAPbouiCOM/InterfaceTypes.cs).</summary>
    public partial interface IForm
    {
        bool AutoManaged { get; set; }
        BoFormBorderStyle BorderStyle { get; }
        int ClientHeight { get; set; }
        int ClientWidth { get; set; }
        string DefButton { get; set; }
        void EnableMenu(string MenuUID, bool EnableFlag);
        int Height { get; set; }
        int Left { get; set; }
        Menus Menu { get; }
        bool Modal { get; }
        void ResetMenuStatus();
        void Resize(int lWidth, int lHeight);
        bool Selected { get; }
        BoFormStateEnum State { get; set; }
        int SupportedModes { get; set; }
        int Top { get; set; }
        int Type { get; }
        int TypeCount { get; }
        string UDFFormUID { get; }
        string ReportType { get; set; }
        void Update();
        int Width { get; set; }
    }

    /// <summary>The members of an item beyond 001's own declaration.</summary>
    public partial interface IItem
    {
        bool AffectsFormMode { get; set; }
        string Description { get; set; }
        bool DisplayDesc { get; set; }
        int FontSize { get; set; }
        int ForeColor { get; set; }
        BoModeVisualBehavior GetAutoManagedAttribute(BoAutoManagedAttr AttrType, BoAutoFormMode Mode);
        void Refresh();
        bool RightJustified { get; set; }
        void SetAutoManagedAttribute(BoAutoManagedAttr AttrType, int ModeMask, BoModeVisualBehavior Behavior);
        int TextStyle { get; set; }
        void Update();
    }

    public interface IItems : IEnumerable
    {
        Item Add(string UID, BoFormItemTypes Type);
        int Count { get; }
        Item Item(object Index);
        new IEnumerator GetEnumerator();
    }

    public interface IPictureBox
    {
        string Picture { get; set; }
    }

    /// <summary>A keyed list: entries by UID (case-sensitive) or by position.</summary>
    internal class Keyed<T>
    {
        internal readonly List<KeyValuePair<string, T>> List = new List<KeyValuePair<string, T>>();

        internal int Count { get { return List.Count; } }

        internal T Find(object Index)
        {
            if (Index is string)
            {
                foreach (var e in List) if (e.Key == (string)Index) return e.Value;
                // A UID that is not present throws an ArgumentException in this stub. The client
                // raises a COMException through interop instead.
                throw new ArgumentException("'" + Index + "' not found.");
            }
            return List[Convert.ToInt32(Index)].Value;
        }

        internal bool Has(string key) { return List.Any(e => e.Key == key); }

        internal T Put(string key, T value)
        {
            if (Has(key)) throw new ArgumentException("'" + key + "' already exists.");
            List.Add(new KeyValuePair<string, T>(key, value));
            return value;
        }

        internal IEnumerator GetEnumerator() { return List.Select(e => e.Value).GetEnumerator(); }
    }

    public class Forms : IForms
    {
        internal readonly Keyed<Form> Entries = new Keyed<Form>();
        private Form active;
        public int Count { get { return Entries.Count; } }
        // A copy: the client lets a form be closed while its forms are walked.
        public IEnumerator GetEnumerator() { return Entries.List.Select(e => e.Value).ToList().GetEnumerator(); }
        public Form Item(object Index) { return Entries.Find(Index); }

        private Form mainMenu;

        /// <summary>The form the user works in: the last one selected or opened that is still open, else the
        /// client's main menu window (system form 169).</summary>
        public Form ActiveForm
        {
            get
            {
                if (active != null && Entries.List.Any(e => e.Value == active)) return active;
                return Entries.List.Where(e => e.Value.Visible).Select(e => e.Value).LastOrDefault()
                    ?? (mainMenu ?? (mainMenu = new Form { UniqueID = "169", TypeEx = "169", Title = "Main Menu", IsSystem = true }));
            }
            set { active = value; }
        }
    }

    public class Form : IForm
    {
        private bool visible;
        private BoFormMode mode = BoFormMode.fm_OK_MODE;

        public Form()
        {
            Items = new Items(this);
            DataSources = new DataSource(this);
            BusinessObject = new BusinessObject();
            DataBrowser = new DataBrowser();
            ChooseFromLists = new ChooseFromListCollection();
            Settings = new FormSettings();
            Menu = new Menus(null);
            Title = string.Empty;
            TypeEx = string.Empty;
            ActiveItem = string.Empty;
        }

        /// <summary>The form's XML as loaded (the form element), given back by GetAsXML.</summary>
        internal System.Xml.XmlElement Xml { get; set; }

        public Items Items { get; private set; }
        public DataSource DataSources { get; private set; }
        public string Title { get; set; }
        /// <summary>Switching a UDO form into find or add mode empties it, as the client does.</summary>
        public BoFormMode Mode
        {
            get { return mode; }
            set
            {
                if (value != mode && (value == BoFormMode.fm_FIND_MODE || value == BoFormMode.fm_ADD_MODE)) ClientActions.ClearData(this, value == BoFormMode.fm_FIND_MODE);
                mode = value;
            }
        }
        public int PaneLevel { get; set; }
        public string UniqueID { get; set; }
        public string TypeEx { get; set; }
        public BusinessObject BusinessObject { get; private set; }
        public DataBrowser DataBrowser { get; private set; }
        public ChooseFromListCollection ChooseFromLists { get; private set; }
        public FormSettings Settings { get; private set; }
        public bool IsSystem { get; set; }
        /// <summary>
        /// Only stored here. In the client, setting ActiveItem moves the focus to that item.
        /// </summary>
        public string ActiveItem { get; set; }

        public bool Visible
        {
            get { return visible; }
            set
            {
                visible = value;
                if (value) Select();
            }
        }

        public void Select() { Application.Instance.Forms.ActiveForm = this; }

        /// <summary>Closes the form as the client does: et_FORM_CLOSE and et_FORM_UNLOAD, before and after.</summary>
        public void Close() { ClientActions.CloseForm(this); }

        /// <summary>
        /// Refresh, Freeze, EnableMenu, ResetMenuStatus and Update have empty bodies in this stub.
        /// In the client they redraw the form, hold back its redraw, and enable or disable menus
        /// while the form is active.
        /// </summary>
        public void Refresh() { }
        public string GetAsXML() { return FormXml.Write(this); }
        public void Freeze(bool newVal) { }
        /// <summary>
        /// Only stored. With AutoManaged on, the client enables and disables items by form mode as
        /// their auto-managed attributes say; this stub neither keeps those attributes nor applies
        /// them.
        /// </summary>
        public bool AutoManaged { get; set; }
        public BoFormBorderStyle BorderStyle { get; set; }
        public int ClientHeight { get; set; }
        public int ClientWidth { get; set; }
        public string DefButton { get; set; }
        public void EnableMenu(string MenuUID, bool EnableFlag) { }
        public int Height { get; set; }
        public int Left { get; set; }
        public Menus Menu { get; private set; }
        public bool Modal { get; set; }
        public void ResetMenuStatus() { }
        public void Resize(int lWidth, int lHeight) { Width += lWidth; Height += lHeight; }
        public bool Selected { get { return Application.Instance.Forms.ActiveForm == this; } }
        public BoFormStateEnum State { get; set; }
        public int SupportedModes { get; set; }
        public int Top { get; set; }
        public int Type { get { int t; return int.TryParse(TypeEx, out t) ? t : 0; } }
        public int TypeCount { get; set; }
        public string UDFFormUID { get; set; }
        public string ReportType { get; set; }
        public void Update() { }
        public int Width { get; set; }

        /// <summary>A value the user or the add-on changed in an item: an OK-mode form goes to update mode.</summary>
        internal void Changed(Item item)
        {
            if (Mode == BoFormMode.fm_OK_MODE && (item == null || item.AffectsFormMode)) Mode = BoFormMode.fm_UPDATE_MODE;
        }
    }

    public class Items : IItems
    {
        private readonly Form form;
        internal readonly Keyed<Item> Entries = new Keyed<Item>();

        internal Items(Form form) { this.form = form; }

        public int Count { get { return Entries.Count; } }
        public IEnumerator GetEnumerator() { return Entries.GetEnumerator(); }
        public Item Add(string UID, BoFormItemTypes Type) { return Entries.Put(UID, new Item(form, UID, Type)); }
        public Item Item(object Index) { return Entries.Find(Index); }
    }

    public class Item : IItem
    {
        internal Item(Form form, string uid, BoFormItemTypes type)
        {
            Form = form;
            UniqueID = uid;
            Type = type;
            Visible = Enabled = AffectsFormMode = true;
            Specific = NewSpecific(type, new Slot(form, null), this, null);
        }

        internal Form Form { get; private set; }

        /// <summary>The specific of an item or of a matrix cell of this type, keeping its value in slot.</summary>
        internal static object NewSpecific(BoFormItemTypes type, Slot slot, Item item, ValidValues validValues)
        {
            switch (type)
            {
                case BoFormItemTypes.it_EDIT:
                case BoFormItemTypes.it_EXTEDIT: return new EditText(slot, item);
                case BoFormItemTypes.it_COMBO_BOX: return new ComboBox(slot, item, validValues);
                case BoFormItemTypes.it_CHECK_BOX: return new CheckBox(slot, item);
                case BoFormItemTypes.it_OPTION_BUTTON: return new OptionBtn(slot, item);
                case BoFormItemTypes.it_STATIC: return new StaticText();
                case BoFormItemTypes.it_BUTTON: return new Button();
                case BoFormItemTypes.it_FOLDER: return new Folder(slot, item);
                case BoFormItemTypes.it_LINKED_BUTTON: return item == null ? (object)new EditText(slot, null) : new LinkedButton();
                case BoFormItemTypes.it_PICTURE: return new PictureBox(slot);
                case BoFormItemTypes.it_PANE_COMBO_BOX: return new PaneComboBox(slot);
                case BoFormItemTypes.it_ACTIVE_X: return new ActiveX();
                case BoFormItemTypes.it_MATRIX: return new Matrix(item);
                case BoFormItemTypes.it_GRID: return new Grid(item);
            }
            return new EditText(slot, item);
        }

        public dynamic Specific { get; private set; }
        public int Top { get; set; }
        public int Left { get; set; }
        public int Height { get; set; }
        public int Width { get; set; }
        public bool Visible { get; set; }
        public int FromPane { get; set; }
        public int ToPane { get; set; }
        public bool Enabled { get; set; }
        public BoFormItemTypes Type { get; private set; }
        public string UniqueID { get; private set; }
        public string LinkTo { get; set; }

        /// <summary>Clicks the item as the user does (see ClientActions.ClickItem): a button is pressed.</summary>
        public void Click(BoCellClickType ClickType = BoCellClickType.ct_Regular) { ClientActions.ClickItem(Form, this, null, -1, 0); }

        public int BackColor { get; set; }
        public bool AffectsFormMode { get; set; }
        public string Description { get; set; }
        public bool DisplayDesc { get; set; }
        public int FontSize { get; set; }
        public int ForeColor { get; set; }
        /// <summary>
        /// Auto-managed attributes are not kept here. The getter gives the default value and the
        /// setter ignores its arguments, while the client records a behaviour per attribute and
        /// mode.
        /// </summary>
        public BoModeVisualBehavior GetAutoManagedAttribute(BoAutoManagedAttr AttrType, BoAutoFormMode Mode) { return default(BoModeVisualBehavior); }
        public void Refresh() { }
        public bool RightJustified { get; set; }
        public void SetAutoManagedAttribute(BoAutoManagedAttr AttrType, int ModeMask, BoModeVisualBehavior Behavior) { }
        public int TextStyle { get; set; }
        /// <summary>
        /// Refresh and Update do nothing in this stub; the client redraws the item.
        /// </summary>
        public void Update() { }
    }

    /// <summary>
    /// Where a specific keeps its value: the data source its DataBind names on its form, or (unbound, or a
    /// matrix cell) a getter and setter of its own.
    /// </summary>
    internal sealed class Slot
    {
        private readonly Form form;
        private string own = string.Empty;
        internal DataBind Bind;
        internal Func<string> Getter;
        internal Action<string> Setter;

        internal Slot(Form form, DataBind bind)
        {
            this.form = form;
            Bind = bind;
        }

        internal string Value
        {
            get
            {
                if (Getter != null) return Getter();
                if (!Bound) return own;
                var ds = form.DataSources;
                if (Bind.TableName == "") return ds.UserDataSources.Item(Bind.Alias).Value;
                if (ds.DBDataSources.Entries.Has(Bind.TableName))
                {
                    var db = ds.DBDataSources.Item(Bind.TableName);
                    return db.Size == 0 ? string.Empty : db.GetValue(Bind.Alias, db.Offset);
                }
                var dt = ds.DataTables.Item(Bind.TableName);
                return dt.Rows.Count == 0 ? string.Empty : Convert.ToString(dt.GetValue(Bind.Alias, dt.Rows.Offset));
            }
            set
            {
                value = value ?? string.Empty;
                if (Setter != null) { Setter(value); return; }
                if (!Bound) { own = value; return; }
                var ds = form.DataSources;
                if (Bind.TableName == "") { ds.UserDataSources.Item(Bind.Alias).Value = value; return; }
                if (ds.DBDataSources.Entries.Has(Bind.TableName))
                {
                    var db = ds.DBDataSources.Item(Bind.TableName);
                    if (db.Size == 0) db.InsertRecord(0);
                    db.SetValue(Bind.Alias, db.Offset, value);
                    return;
                }
                var dt = ds.DataTables.Item(Bind.TableName);
                if (dt.Rows.Count == 0) dt.Rows.Add();
                dt.SetValue(Bind.Alias, dt.Rows.Offset, value);
            }
        }

        private bool Bound { get { return form != null && Bind != null && Bind.DataBound && !string.IsNullOrEmpty(Bind.Alias); } }
    }

    public class DataBind
    {
        public DataBind() { TableName = Alias = string.Empty; }

        public string TableName { get; private set; }
        public string Alias { get; private set; }
        public bool DataBound { get; private set; }

        public void SetBound(bool Bound, string TableName = "", string Alias = "")
        {
            DataBound = Bound;
            this.TableName = TableName ?? string.Empty;
            this.Alias = Alias ?? string.Empty;
        }

        public void Bind(string UID, string ColumnUID)
        {
            SetBound(true, UID, ColumnUID);
        }
    }

    /// <summary>What every value-holding specific shares: its slot, its item, its binding.</summary>
    public abstract class ValueSpecific
    {
        internal readonly Slot Slot;
        internal readonly Item Owner;

        internal ValueSpecific(Slot slot, Item owner)
        {
            Slot = slot;
            Owner = owner;
            if (slot.Bind == null) slot.Bind = new DataBind();
            ValOn = "Y";
            ValOff = "N";
        }

        public DataBind DataBind { get { return Slot.Bind; } }
        internal string ValOn { get; set; }
        internal string ValOff { get; set; }

        /// <summary>Sets the value as the user or the add-on does: an OK-mode form goes to update mode.</summary>
        internal void Put(string value)
        {
            if (Slot.Value == (value ?? string.Empty)) return;
            Slot.Value = value;
            if (Owner != null) Owner.Form.Changed(Owner);
        }
    }

    public class EditText : ValueSpecific
    {
        internal EditText(Slot slot, Item owner) : base(slot, owner) { ChooseFromListUID = ChooseFromListAlias = string.Empty; }

        public string Value { get { return Slot.Value; } set { Put(value); } }
        public string String { get { return Value; } set { Value = value; } }
        /// <summary>
        /// Only stored. Setting it does not change the form's ActiveItem, while in the client it
        /// puts the focus on the item.
        /// </summary>
        public bool Active { get; set; }
        public string ChooseFromListUID { get; set; }
        public string ChooseFromListAlias { get; set; }
        public BoPickerType PickerType { get; set; }
    }

    public class ComboBox : ValueSpecific, IComboBox
    {
        internal ComboBox(Slot slot, Item owner, ValidValues validValues) : base(slot, owner) { ValidValues = validValues ?? new ValidValues(); }

        public ValidValues ValidValues { get; private set; }
        public ValidValue Selected { get { return ValidValues.Cast<ValidValue>().FirstOrDefault(v => v.Value == Slot.Value.TrimEnd()); } }
        public bool Active { get; set; }
        public string Value { get { return Slot.Value; } }

        public void Select(object Index, BoSearchKey SearchKey = BoSearchKey.psk_ByValue) { Put(ValidValues.Find(Index, SearchKey).Value); }
        public void SelectExclusive(object Index, BoSearchKey SearchKey = BoSearchKey.psk_ByValue) { Select(Index, SearchKey); }
    }

    public class CheckBox : ValueSpecific
    {
        internal CheckBox(Slot slot, Item owner) : base(slot, owner) { }

        public string Caption { get; set; }
        public bool Checked { get { return Slot.Value.TrimEnd() == ValOn; } set { Put(value ? ValOn : ValOff); } }
    }

    public class OptionBtn : ValueSpecific
    {
        internal OptionBtn(Slot slot, Item owner) : base(slot, owner) { }

        public string Caption { get; set; }
        internal string GroupWith { get; set; }

        /// <summary>Selected when its data source holds its own value; buttons of a group share one user data source.</summary>
        public bool Selected
        {
            get { return Slot.Value.TrimEnd() == ValOn; }
            set { if (value) Put(ValOn); else if (Selected) Put(ValOff); }
        }
    }

    public class Folder : ValueSpecific
    {
        internal Folder(Slot slot, Item owner) : base(slot, owner) { }

        public string Caption { get; set; }
        internal int Pane { get; set; }

        /// <summary>Selects the folder (the form's other unbound folders are no longer selected): its form shows the folder's pane.</summary>
        public void Select()
        {
            if (Owner != null)
                foreach (Item i in Owner.Form.Items)
                {
                    var other = i.Specific as Folder;
                    if (other != null && other != this && !other.DataBind.DataBound) other.Slot.Value = other.ValOff;
                }
            Slot.Value = ValOn;
            if (Owner != null && Pane > 0) Owner.Form.PaneLevel = Pane;
        }

        public bool Selected
        {
            get { return Slot.Value.TrimEnd() == ValOn; }
            set { if (value) Select(); else if (Selected) Slot.Value = ValOff; }
        }
    }

    public class StaticText
    {
        public string Caption { get; set; }
    }

    public class Button
    {
        public string Caption { get; set; }
    }

    public class PaneComboBox : ValueSpecific
    {
        internal PaneComboBox(Slot slot) : base(slot, null) { }
    }

    public class PictureBox : ValueSpecific, IPictureBox
    {
        internal PictureBox(Slot slot) : base(slot, null) { }

        public string Picture { get { return Slot.Value; } set { Slot.Value = value; } }
    }

    public class LinkedButton
    {
        public string LinkedObjectType { get; set; }
    }

    public class ActiveX
    {
        /// <summary>
        /// Setting ClassID creates no control in this stub, and Object is only what was last
        /// assigned. The client builds the control from ClassID and gives it back as Object.
        /// </summary>
        public string ClassID { get; set; }
        public dynamic Object { get; set; }
    }

    public class ValidValues : IEnumerable
    {
        private readonly List<ValidValue> list = new List<ValidValue>();

        public int Count { get { return list.Count; } }

        public ValidValue Add(string Value, string Description)
        {
            if (list.Any(v => v.Value == Value)) throw new ArgumentException("Valid value '" + Value + "' already exists.");
            var vv = new ValidValue { Value = Value, Description = Description };
            list.Add(vv);
            return vv;
        }

        public void Remove(object Index, BoSearchKey SearchKey = BoSearchKey.psk_ByValue) { list.Remove(Find(Index, SearchKey)); }

        public ValidValue Item(object Index) { return Find(Index, Index is string ? BoSearchKey.psk_ByValue : BoSearchKey.psk_Index); }

        internal ValidValue Find(object Index, BoSearchKey key)
        {
            ValidValue v = key == BoSearchKey.psk_Index ? list[Convert.ToInt32(Index)]
                : list.FirstOrDefault(x => (key == BoSearchKey.psk_ByDescription ? x.Description : x.Value) == Convert.ToString(Index));
            if (v == null) throw new ArgumentException("Valid value '" + Index + "' not found.");
            return v;
        }

        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }

    public class ValidValue
    {
        public string Value { get; internal set; }
        public string Description { get; internal set; }
    }

    public class BusinessObject
    {
        public BusinessObject() { Key = Type = string.Empty; }

        public string Key { get; set; }
        public string Type { get; set; }
    }

    public class DataBrowser
    {
        public DataBrowser() { BrowseBy = string.Empty; }

        public string BrowseBy { get; set; }
    }

    public class FormSettings
    {
        public bool EnableRowFormat { get; set; }
        public string MatrixUID { get; set; }
    }

    public class ChooseFromListCollection
    {
        internal readonly Keyed<ChooseFromList> Entries = new Keyed<ChooseFromList>();
        public int Count { get { return Entries.Count; } }
        public ChooseFromList Item(object Index) { return Entries.Find(Index); }
    }

    public class ChooseFromList
    {
        private Conditions conditions = new Conditions();

        public string UniqueID { get; set; }
        public string ObjectType { get; set; }
        internal bool MultiSelection { get; set; }
        public Conditions GetConditions() { return conditions; }
        public void SetConditions(Conditions Conditions) { conditions = Conditions ?? new Conditions(); }
    }

    public class Conditions
    {
        private readonly List<Condition> list = new List<Condition>();

        public int Count { get { return list.Count; } }

        public Condition Add()
        {
            var c = new Condition();
            list.Add(c);
            return c;
        }

        public Condition Item(object Index) { return list[Convert.ToInt32(Index)]; }

        /// <summary>The conditions as SQL over a table's columns, values as parameters @p&lt;first&gt;...; "" when none.</summary>
        internal string Where(List<object> args)
        {
            var sb = new System.Text.StringBuilder();
            for (int i = 0; i < list.Count; i++)
            {
                var c = list[i];
                if (i > 0) sb.Append(list[i - 1].Relationship == BoConditionRelationship.cr_OR ? " OR " : " AND ");
                sb.Append(new string('(', c.BracketOpenNum));
                // Every condition becomes an equality: Operation is not read, so a condition with
                // another operation still compares with '=' here. The client's choose-from-list
                // applies the operation that is set.
                sb.Append("[" + c.Alias.Replace("]", "]]") + "] = @p" + args.Count);
                args.Add(c.CondVal ?? string.Empty);
                sb.Append(new string(')', c.BracketCloseNum));
            }
            return sb.ToString();
        }
    }

    public class Condition
    {
        public Condition() { Alias = CondVal = string.Empty; Operation = BoConditionOperation.co_EQUAL; }

        public string Alias { get; set; }
        public BoConditionOperation Operation { get; set; }
        public string CondVal { get; set; }
        public BoConditionRelationship Relationship { get; set; }
        public int BracketOpenNum { get; set; }
        public int BracketCloseNum { get; set; }
    }

    /// <summary>
    /// Menus: the client's menu bar (Application.Menus) and each menu's sub-menus. A menu is found by its
    /// UID at any depth; the client's own menus are made by ClientActions.ClientMenus.
    /// </summary>
    public class Menus
    {
        private readonly MenuItem owner;
        internal readonly List<MenuItem> List = new List<MenuItem>();

        internal Menus(MenuItem owner) { this.owner = owner; }

        /// <summary>Every menu of the client by its UID, at any depth.</summary>
        private static readonly Dictionary<string, MenuItem> All = new Dictionary<string, MenuItem>();

        public int Count { get { return List.Count; } }

        public MenuItem Item(object Index)
        {
            if (!(Index is string)) return List[Convert.ToInt32(Index)];
            MenuItem m;
            if (!All.TryGetValue((string)Index, out m) && (m = ReportMenu((string)Index)) == null) throw new ArgumentException("Menu '" + Index + "' not found.");
            return m;
        }

        /// <summary>A report imported into the client (OCMN, Type 'C') is a menu of its own: it opens the report's parameter form.</summary>
        private static MenuItem ReportMenu(string uid)
        {
            var r = Db.Query("SELECT Name FROM OCMN WHERE MenuUID = @p0 AND Type = 'C'", uid);
            if (r.Rows.Count == 0) return null;
            return All[uid] = new MenuItem(uid, Db.Text(r.Rows[0][0]), BoMenuType.mt_STRING, null) { Report = true };
        }

        public bool Exists(string UID) { return UID != null && All.ContainsKey(UID); }

        public MenuItem AddEx(MenuCreationParams oCreationPackage)
        {
            string uid = oCreationPackage.UniqueID;
            if (string.IsNullOrEmpty(uid) || All.ContainsKey(uid)) throw new ArgumentException("Menu '" + uid + "' already exists or has no unique ID.");
            // The creation package's Image is not used here, while the client shows that image
            // beside the menu entry.
            var m = new MenuItem(uid, oCreationPackage.String, oCreationPackage.Type, owner) { Enabled = oCreationPackage.Enabled };
            int at = oCreationPackage.Position < 0 || oCreationPackage.Position > List.Count ? List.Count : oCreationPackage.Position;
            List.Insert(at, m);
            All[uid] = m;
            return m;
        }

        public void RemoveEx(string UID)
        {
            MenuItem m;
            if (!All.TryGetValue(UID, out m)) throw new ArgumentException("Menu '" + UID + "' not found.");
            foreach (var sub in m.SubMenus.List.ToList()) m.SubMenus.RemoveEx(sub.UID);
            (m.Parent == null ? Application.Instance.Menus : m.Parent.SubMenus).List.Remove(m);
            All.Remove(UID);
        }

        public string GetAsXML()
        {
            return "<Application><Menus><action type=\"add\">" + Xml(List) + "</action></Menus></Application>";
        }

        private static string Xml(List<MenuItem> items)
        {
            return string.Concat(items.Select(m => "<Menu UniqueID=\"" + System.Security.SecurityElement.Escape(m.UID) + "\" String=\"" + System.Security.SecurityElement.Escape(m.String) + "\" Type=\"" + (int)m.Type + "\""
                + (m.SubMenus.Count == 0 ? "/>" : "><Menus><action type=\"add\">" + Xml(m.SubMenus.List) + "</action></Menus></Menu>")));
        }
    }

    public class MenuItem
    {
        internal MenuItem(string uid, string caption, BoMenuType type, MenuItem parent)
        {
            UID = uid;
            String = caption ?? string.Empty;
            Type = type;
            Parent = parent;
            Enabled = true;
            SubMenus = new Menus(this);
        }

        internal string UID { get; private set; }
        internal BoMenuType Type { get; private set; }
        internal MenuItem Parent { get; private set; }
        internal bool Report { get; set; }
        public string String { get; set; }
        public bool Enabled { get; set; }
        public Menus SubMenus { get; private set; }

        /// <summary>Chooses the menu as the user does: MenuEvent before and after, the client's own action between.</summary>
        public void Activate() { ClientActions.ActivateMenu(UID); }
    }

    public class MenuCreationParams
    {
        public MenuCreationParams() { Position = -1; Enabled = true; Type = BoMenuType.mt_STRING; }

        public BoMenuType Type { get; set; }
        public string UniqueID { get; set; }
        public string String { get; set; }
        public int Position { get; set; }
        public bool Enabled { get; set; }
        public string Image { get; set; }
    }
}
