// Stand-in for the ERP client's form loader: form XML (.srf) given to Application.LoadBatchActions
// becomes forms with their data sources, items, specifics, matrix columns, choose-from-lists and data
// browser; Form.GetAsXML gives the form's XML back. The XML read:
//   Application/forms/action[@type='add']/form[@uid,@FormType,@title,@ObjectType,@mode,@visible,@pane,
//     @width,@height,@default_button]
//     datasources/dbdatasources/action/datasource[@tablename]
//     datasources/userdatasources/action/datasource[@uid,@type,@size]
//     datasources/DataTables/DataTable[@Uid] with Query (text) or Columns/Column[@Uid,@Type,@MaxLength]
//     items/action/item[@uid,@type,@left,@top,@width,@height,@visible,@enabled,@from_pane,@to_pane,
//       @linkto,@AffectsFormMode,@description]
//       specific[@caption,@ChooseFromListUID,@ChooseFromListAlias,@val_on,@val_off,@pane,@DataTable,
//         @SelectionMode,@linkedObject] with databind[@databound,@table,@alias] (or its DataTable[@UniqueId,
//         @ColumnUID]: bound to that column of the form's DataTable),
//         ValidValues/action/ValidValue[@value,@description],
//         columns/action/column[@uid,@type,@title,@visible,@editable,@ChooseFromListUID,
//           @ChooseFromListAlias,@val_on,@val_off] (with their own databind and ValidValues, and a
//           link column's ExtendedObject[@linkedObject])
//     ChooseFromListCollection/action/ChooseFromList[@UniqueID,@ObjectType,@MultiSelection]
//       with conditions/condition[@alias,@cond_value,@relationship,@bracket_open_num,@bracket_close_num]
//     DataBrowser[@BrowseBy], Settings[@MatrixUID,@EnableRowFormat]
using System;
using System.Globalization;
using System.Linq;
using System.Xml;

namespace SAPbouiCOM
{
    internal static class FormXml
    {
        /// <summary>The forms of a batch, added to the client (each raising et_FORM_LOAD before and after).</summary>
        internal static void Load(string xml)
        {
            var doc = new XmlDocument();
            doc.LoadXml(xml);
            // Only form add actions are read here. Other action types, and the menus a batch can
            // carry (which the client's LoadBatchActions also applies), are skipped. A batch with
            // no form to add throws.
            var forms = doc.SelectNodes("/Application/forms/action[@type='add']/form");
            if (forms.Count == 0) throw new ArgumentException("The batch holds no form to add.");
            foreach (XmlElement e in forms) ClientActions.OpenForm(Read(e));
        }

        internal static Form Read(XmlElement e)
        {
            var app = Application.Instance;
            string uid = e.GetAttribute("uid");
            if (uid == "" || app.Forms.Entries.Has(uid)) throw new ArgumentException("Form uid '" + uid + "' is empty or already open.");
            var f = new Form
            {
                UniqueID = uid,
                TypeEx = e.GetAttribute("FormType"),
                Title = e.GetAttribute("title"),
                Width = Int(e, "width"),
                Height = Int(e, "height"),
                Left = Int(e, "left"),
                Top = Int(e, "top"),
                PaneLevel = Int(e, "pane"),
                DefButton = e.GetAttribute("default_button"),
                Xml = (XmlElement)e.CloneNode(true),
            };
            f.BusinessObject.Type = e.GetAttribute("ObjectType");
            f.TypeCount = app.Forms.Entries.List.Count(x => x.Value.TypeEx == f.TypeEx) + 1;

            foreach (XmlElement d in e.SelectNodes("datasources/dbdatasources/action/datasource"))
                f.DataSources.DBDataSources.Add(d.GetAttribute("tablename"));
            foreach (XmlElement d in e.SelectNodes("datasources/userdatasources/action/datasource"))
                f.DataSources.UserDataSources.Add(d.GetAttribute("uid"), (BoDataType)Int(d, "type"), Int(d, "size"));
            foreach (XmlElement d in e.SelectNodes("datasources/DataTables/DataTable"))
            {
                var dt = f.DataSources.DataTables.Add(d.GetAttribute("Uid"));
                var q = d.SelectSingleNode("Query");
                if (q != null && q.InnerText.Trim() != "") dt.ExecuteQuery(q.InnerText);
                foreach (XmlElement c in d.SelectNodes("Columns/Column"))
                    dt.Columns.Add(c.GetAttribute("Uid"), (BoFieldsType)Int(c, "Type", 1), Int(c, "MaxLength", 254));
            }

            foreach (XmlElement c in e.SelectNodes("ChooseFromListCollection/action/ChooseFromList"))
            {
                if (c.GetAttribute("UniqueID") == "-1" || c.GetAttribute("UniqueID") == "") continue;
                var cfl = new ChooseFromList { UniqueID = c.GetAttribute("UniqueID"), ObjectType = c.GetAttribute("ObjectType"), MultiSelection = c.GetAttribute("MultiSelection") == "1" };
                var conds = new Conditions();
                foreach (XmlElement k in c.SelectNodes("conditions/condition"))
                {
                    var cond = conds.Add();
                    cond.Alias = k.GetAttribute("alias");
                    cond.CondVal = k.GetAttribute("cond_value");
                    cond.Relationship = (BoConditionRelationship)Int(k, "relationship");
                    cond.BracketOpenNum = Int(k, "bracket_open_num");
                    cond.BracketCloseNum = Int(k, "bracket_close_num");
                }
                cfl.SetConditions(conds);
                f.ChooseFromLists.Entries.Put(cfl.UniqueID, cfl);
            }

            foreach (XmlElement i in e.SelectNodes("items/action[@type='add']/item")) ReadItem(f, i);

            var browser = (XmlElement)e.SelectSingleNode("DataBrowser");
            if (browser != null) f.DataBrowser.BrowseBy = browser.GetAttribute("BrowseBy");
            var settings = (XmlElement)e.SelectSingleNode("Settings");
            if (settings != null)
            {
                f.Settings.MatrixUID = settings.GetAttribute("MatrixUID");
                f.Settings.EnableRowFormat = settings.GetAttribute("EnableRowFormat") == "1";
            }

            string mode = e.GetAttribute("mode");
            f.Mode = mode != "" ? (BoFormMode)Int(e, "mode") : f.BusinessObject.Type != "" ? BoFormMode.fm_ADD_MODE : BoFormMode.fm_OK_MODE;
            f.Visible = e.GetAttribute("visible") != "0";
            return f;
        }

        private static void ReadItem(Form f, XmlElement i)
        {
            var item = f.Items.Add(i.GetAttribute("uid"), (BoFormItemTypes)Int(i, "type"));
            item.Left = Int(i, "left");
            item.Top = Int(i, "top");
            item.Width = Int(i, "width");
            item.Height = Int(i, "height");
            item.Visible = i.GetAttribute("visible") != "0";
            item.Enabled = i.GetAttribute("enabled") != "0";
            item.FromPane = Int(i, "from_pane");
            item.ToPane = Int(i, "to_pane");
            item.LinkTo = i.GetAttribute("linkto");
            item.Description = i.GetAttribute("description");
            item.AffectsFormMode = i.GetAttribute("AffectsFormMode") != "0";
            var s = (XmlElement)i.SelectSingleNode("specific") ?? i.OwnerDocument.CreateElement("specific");
            object spec = item.Specific;

            var vs = spec as ValueSpecific;
            if (vs != null)
            {
                Bind(vs.DataBind, s);
                if (s.HasAttribute("val_on")) vs.ValOn = s.GetAttribute("val_on");
                if (s.HasAttribute("val_off")) vs.ValOff = s.GetAttribute("val_off");
            }
            if (spec is EditText)
            {
                ((EditText)spec).ChooseFromListUID = s.GetAttribute("ChooseFromListUID");
                ((EditText)spec).ChooseFromListAlias = s.GetAttribute("ChooseFromListAlias");
            }
            if (spec is ComboBox) ReadValidValues(((ComboBox)spec).ValidValues, s);
            if (spec is CheckBox) ((CheckBox)spec).Caption = s.GetAttribute("caption");
            if (spec is OptionBtn) { ((OptionBtn)spec).Caption = s.GetAttribute("caption"); ((OptionBtn)spec).GroupWith = s.GetAttribute("GroupWith"); }
            if (spec is Folder) { ((Folder)spec).Caption = s.GetAttribute("caption"); ((Folder)spec).Pane = Int(s, "pane"); }
            if (spec is StaticText) ((StaticText)spec).Caption = s.GetAttribute("caption");
            if (spec is Button) ((Button)spec).Caption = s.GetAttribute("caption");
            if (spec is LinkedButton) ((LinkedButton)spec).LinkedObjectType = s.GetAttribute("linkedObject");
            if (spec is Grid)
            {
                var grid = (Grid)spec;
                grid.SelectionMode = (BoMatrixSelect)Int(s, "SelectionMode");
                if (s.GetAttribute("DataTable") != "") grid.DataTable = f.DataSources.DataTables.Item(s.GetAttribute("DataTable"));
            }
            if (spec is Matrix)
            {
                foreach (XmlElement c in s.SelectNodes("columns/action/column"))
                {
                    var col = ((Matrix)spec).Columns.Add(c.GetAttribute("uid"), (BoFormItemTypes)Int(c, "type", 16));
                    col.Title = c.GetAttribute("title");
                    col.Visible = c.GetAttribute("visible") != "0";
                    col.Editable = c.GetAttribute("editable") != "0";
                    col.ChooseFromListUID = c.GetAttribute("ChooseFromListUID");
                    col.ChooseFromListAlias = c.GetAttribute("ChooseFromListAlias");
                    if (c.HasAttribute("val_on")) col.ValOn = c.GetAttribute("val_on");
                    if (c.HasAttribute("val_off")) col.ValOff = c.GetAttribute("val_off");
                    Bind(col.DataBind, c);
                    ReadValidValues(col.ValidValues, c);
                    var link = (XmlElement)c.SelectSingleNode("ExtendedObject");
                    if (link != null && col.ExtendedObject is LinkedButton) ((LinkedButton)col.ExtendedObject).LinkedObjectType = link.GetAttribute("linkedObject");
                }
            }
        }

        private static void Bind(DataBind bind, XmlElement parent)
        {
            var b = (XmlElement)parent.SelectSingleNode("databind");
            var t = b == null ? null : (XmlElement)b.SelectSingleNode("DataTable");
            if (t != null) bind.SetBound(true, t.GetAttribute("UniqueId"), t.GetAttribute("ColumnUID"));
            else if (b != null) bind.SetBound(b.GetAttribute("databound") == "1", b.GetAttribute("table"), b.GetAttribute("alias"));
        }

        private static void ReadValidValues(ValidValues values, XmlElement parent)
        {
            foreach (XmlElement v in parent.SelectNodes("ValidValues/action/ValidValue"))
                values.Add(v.GetAttribute("value"), v.GetAttribute("description"));
        }

        private static int Int(XmlElement e, string name, int dflt = 0)
        {
            int v;
            return int.TryParse(e.GetAttribute(name), NumberStyles.Integer, CultureInfo.InvariantCulture, out v) ? v : dflt;
        }

        /// <summary>The form as XML: as loaded, with its uid, title and mode as they are now.</summary>
        internal static string Write(Form f)
        {
            // The XML given back is the form element as loaded, with only its uid, FormType, title
            // and mode refreshed. Items added, moved or changed after loading are not in it. The
            // client's GetAsXML describes the form as it stands now.
            var e = f.Xml != null ? (XmlElement)f.Xml.CloneNode(true) : new XmlDocument().CreateElement("form");
            e.SetAttribute("uid", f.UniqueID);
            e.SetAttribute("FormType", f.TypeEx);
            e.SetAttribute("title", f.Title);
            e.SetAttribute("mode", ((int)f.Mode).ToString(CultureInfo.InvariantCulture));
            return "<?xml version=\"1.0\" encoding=\"UTF-16\"?><Application><forms><action type=\"add\">" + e.OuterXml + "</action></forms></Application>";
        }
    }
}
