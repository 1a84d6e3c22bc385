// Stand-in for the ERP client's UI API: forms and their items. Declared with plain working bodies
// (properties that keep their values, collections); loading forms from XML, raising events and the
// client's own form behaviour come with a later part of the stand-in.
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
                throw new ArgumentException("'" + Index + "' not found.");
            }
            return List[Convert.ToInt32(Index)].Value;
        }

        internal T Put(string key, T value)
        {
            List.Add(new KeyValuePair<string, T>(key, value));
            return value;
        }

        internal IEnumerator GetEnumerator() { return List.Select(e => e.Value).GetEnumerator(); }
    }

    public class Forms : IForms
    {
        internal readonly Keyed<Form> Entries = new Keyed<Form>();
        public int Count { get { return Entries.Count; } }
        public IEnumerator GetEnumerator() { return Entries.GetEnumerator(); }
        public Form Item(object Index) { return Entries.Find(Index); }
        public Form ActiveForm { get; set; }
    }

    public class Form : IForm
    {
        public Form()
        {
            Items = new Items();
            DataSources = new DataSource();
            BusinessObject = new BusinessObject();
            DataBrowser = new DataBrowser();
            ChooseFromLists = new ChooseFromListCollection();
            Settings = new FormSettings();
            Menu = new Menus();
        }

        public Items Items { get; private set; }
        public DataSource DataSources { get; private set; }
        public string Title { get; set; }
        public bool Visible { get; set; }
        public BoFormMode Mode { get; set; }
        public int PaneLevel { get; set; }
        public void Select() { Application.Instance.Forms.ActiveForm = this; }
        public void Close() { Application.Instance.Forms.Entries.List.RemoveAll(e => e.Value == this); }
        public void Refresh() { }
        public string GetAsXML() { return "<Application><forms><action type=\"add\"><form uid=\"" + UniqueID + "\" FormType=\"" + TypeEx + "\" title=\"" + System.Security.SecurityElement.Escape(Title) + "\"/></action></forms></Application>"; }
        public string UniqueID { get; set; }
        public void Freeze(bool newVal) { }
        public string TypeEx { get; set; }
        public BusinessObject BusinessObject { get; private set; }
        public DataBrowser DataBrowser { get; private set; }
        public ChooseFromListCollection ChooseFromLists { get; private set; }
        public FormSettings Settings { get; private set; }
        public bool IsSystem { get; set; }
        public string ActiveItem { get; set; }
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
    }

    public class Items : IItems
    {
        internal readonly Keyed<Item> Entries = new Keyed<Item>();
        public int Count { get { return Entries.Count; } }
        public IEnumerator GetEnumerator() { return Entries.GetEnumerator(); }
        public Item Add(string UID, BoFormItemTypes Type) { return Entries.Put(UID, new Item(UID, Type)); }
        public Item Item(object Index) { return Entries.Find(Index); }
    }

    public class Item : IItem
    {
        public Item(string uid, BoFormItemTypes type)
        {
            UniqueID = uid;
            Type = type;
            Visible = Enabled = true;
            Specific = NewSpecific(type);
        }

        private static object NewSpecific(BoFormItemTypes type)
        {
            switch (type)
            {
                case BoFormItemTypes.it_EDIT:
                case BoFormItemTypes.it_EXTEDIT: return new EditText();
                case BoFormItemTypes.it_COMBO_BOX: return new ComboBox();
                case BoFormItemTypes.it_CHECK_BOX: return new CheckBox();
                case BoFormItemTypes.it_STATIC: return new StaticText();
                case BoFormItemTypes.it_FOLDER: return new Folder();
                case BoFormItemTypes.it_OPTION_BUTTON: return new OptionBtn();
                case BoFormItemTypes.it_LINKED_BUTTON: return new LinkedButton();
                case BoFormItemTypes.it_PICTURE: return new PictureBox();
                case BoFormItemTypes.it_PANE_COMBO_BOX: return new PaneComboBox();
                case BoFormItemTypes.it_ACTIVE_X: return new ActiveX();
                case BoFormItemTypes.it_MATRIX: return new Matrix();
                case BoFormItemTypes.it_GRID: return new Grid();
            }
            return new object();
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
        public void Click(BoCellClickType ClickType = BoCellClickType.ct_Regular) { }
        public int BackColor { get; set; }
        public bool AffectsFormMode { get; set; }
        public string Description { get; set; }
        public bool DisplayDesc { get; set; }
        public int FontSize { get; set; }
        public int ForeColor { get; set; }
        public BoModeVisualBehavior GetAutoManagedAttribute(BoAutoManagedAttr AttrType, BoAutoFormMode Mode) { return default(BoModeVisualBehavior); }
        public void Refresh() { }
        public bool RightJustified { get; set; }
        public void SetAutoManagedAttribute(BoAutoManagedAttr AttrType, int ModeMask, BoModeVisualBehavior Behavior) { }
        public int TextStyle { get; set; }
        public void Update() { }
    }

    public class DataBind
    {
        public string TableName { get; private set; }
        public string Alias { get; private set; }
        public bool DataBound { get; private set; }

        public void SetBound(bool Bound, string TableName = "", string Alias = "")
        {
            DataBound = Bound;
            this.TableName = TableName;
            this.Alias = Alias;
        }

        public void Bind(string UID, string ColumnUID)
        {
            SetBound(true, UID, ColumnUID);
        }
    }

    public class EditText
    {
        public EditText() { DataBind = new DataBind(); Value = string.Empty; }

        public string Value { get; set; }
        public string String { get { return Value; } set { Value = value; } }
        public bool Active { get; set; }
        public string ChooseFromListAlias { get; set; }
        public BoPickerType PickerType { get; set; }
        public DataBind DataBind { get; private set; }
    }

    public class ComboBox : IComboBox
    {
        public ComboBox() { DataBind = new DataBind(); ValidValues = new ValidValues(); }

        public ValidValues ValidValues { get; private set; }
        public ValidValue Selected { get; private set; }
        public DataBind DataBind { get; private set; }
        public bool Active { get; set; }
        public string Value { get { return Selected == null ? string.Empty : Selected.Value; } }

        public void Select(object Index, BoSearchKey SearchKey = BoSearchKey.psk_ByValue) { Selected = ValidValues.Find(Index, SearchKey); }
        public void SelectExclusive(object Index, BoSearchKey SearchKey = BoSearchKey.psk_ByValue) { Select(Index, SearchKey); }
    }

    public class CheckBox
    {
        public CheckBox() { DataBind = new DataBind(); }

        public bool Checked { get; set; }
        public DataBind DataBind { get; private set; }
    }

    public class StaticText
    {
        public string Caption { get; set; }
    }

    public class Folder
    {
    }

    public class OptionBtn
    {
        public OptionBtn() { DataBind = new DataBind(); }

        public bool Selected { get; set; }
        public DataBind DataBind { get; private set; }
    }

    public class PaneComboBox
    {
        public PaneComboBox() { DataBind = new DataBind(); }

        public DataBind DataBind { get; private set; }
    }

    public class PictureBox : IPictureBox
    {
        public PictureBox() { DataBind = new DataBind(); }

        public string Picture { get; set; }
        public DataBind DataBind { get; private set; }
    }

    public class LinkedButton
    {
        public string LinkedObjectType { get; set; }
    }

    public class ActiveX
    {
        public string ClassID { get; set; }
        public dynamic Object { get; set; }
    }

    public class ValidValues : IEnumerable
    {
        private readonly List<ValidValue> list = new List<ValidValue>();

        public int Count { get { return list.Count; } }

        public ValidValue Add(string Value, string Description)
        {
            var v = new ValidValue { Value = Value, Description = Description };
            list.Add(v);
            return v;
        }

        public void Remove(object Index, BoSearchKey SearchKey = BoSearchKey.psk_ByValue) { list.Remove(Find(Index, SearchKey)); }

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
        public string Key { get; set; }
        public string Type { get; set; }
    }

    public class DataBrowser
    {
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
    }

    public class Condition
    {
        public string Alias { get; set; }
        public BoConditionOperation Operation { get; set; }
        public string CondVal { get; set; }
        public BoConditionRelationship Relationship { get; set; }
        public int BracketOpenNum { get; set; }
        public int BracketCloseNum { get; set; }
    }

    public class Menus
    {
        private readonly Keyed<MenuItem> entries = new Keyed<MenuItem>();
        private List<KeyValuePair<string, MenuItem>> List { get { return entries.List; } }
        public int Count { get { return entries.Count; } }
        public MenuItem Item(object Index) { return entries.Find(Index); }
        public bool Exists(string UID) { return List.Any(e => e.Key == UID); }

        public MenuItem AddEx(MenuCreationParams oCreationPackage)
        {
            var m = new MenuItem { UID = oCreationPackage.UniqueID, String = oCreationPackage.String, Type = oCreationPackage.Type };
            int at = oCreationPackage.Position < 0 || oCreationPackage.Position > List.Count ? List.Count : oCreationPackage.Position;
            List.Insert(at, new KeyValuePair<string, MenuItem>(m.UID, m));
            return m;
        }

        public void RemoveEx(string UID) { List.RemoveAll(e => e.Key == UID); }

        public string GetAsXML()
        {
            return "<Application><Menus><action type=\"add\">" + string.Concat(List.Select(e => "<Menu UniqueID=\"" + e.Key + "\" String=\"" + System.Security.SecurityElement.Escape(e.Value.String) + "\" Type=\"" + (int)e.Value.Type + "\"/>")) + "</action></Menus></Application>";
        }
    }

    public class MenuItem
    {
        public MenuItem() { SubMenus = new Menus(); }

        internal string UID { get; set; }
        internal BoMenuType Type { get; set; }
        public string String { get; set; }
        public Menus SubMenus { get; private set; }
        public void Activate() { }
    }

    public class MenuCreationParams
    {
        public MenuCreationParams() { Position = -1; Enabled = true; }

        public BoMenuType Type { get; set; }
        public string UniqueID { get; set; }
        public string String { get; set; }
        public int Position { get; set; }
        public bool Enabled { get; set; }
        public string Image { get; set; }
    }
}
