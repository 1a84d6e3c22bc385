/*
 * Converts a form layout held in XML into a B1FormLanguagePackage and writes that package's text
 * back into a form XML. CreateLanguagePackage walks the tree recursively. It copies form
 * attributes onto the package and turns item elements of type 4, 8, 113 and 127 into Item objects
 * with captions, columns and valid values. AutoSwitchLanguage loads a spreadsheet into a
 * DataTable, renames the chosen columns to uid, title and description, and overwrites item and
 * column texts whose uid matches exactly one row. Translate reflects over the package's [Key],
 * [Translate] and [SubNode] properties to find each matching element, sets its attributes, and
 * raises ElementNoFoundEvent when a lookup finds nothing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Collections;
using System.Reflection;
using System.Data;

namespace SAPBoAddonUI
{
    public class Translater
    {
        /// <summary>
        /// Handlers receive the attribute name and the value used in a lookup that matched no
        /// element.
        /// </summary>
        public delegate void ElementNoFoundHandler(string key, string value);
        /// <summary>
        /// Backing list for the event; it is null while no handler is subscribed, and
        /// TranslateByRecursion checks that before invoking it.
        /// </summary>
        private ElementNoFoundHandler _ElementNoFoundHandlerList;
        public event ElementNoFoundHandler ElementNoFoundEvent
        {
            // Subscribes without a lock: the handler is combined into a snapshot, and
            // CompareExchange installs the result only if the field still holds that snapshot;
            // otherwise temp receives the newer list and the loop retries, so concurrent adds do
            // not overwrite each other.
            add
            {
                ElementNoFoundHandler temp = _ElementNoFoundHandlerList;
                ElementNoFoundHandler newhandler;
                do
                {
                    newhandler = temp;
                    ElementNoFoundHandler beCall = (ElementNoFoundHandler)Delegate.Combine(newhandler, value);
                    temp = System.Threading.Interlocked.CompareExchange(ref _ElementNoFoundHandlerList, beCall, newhandler);
                } while(temp != newhandler);
            }
            // Mirrors add using Delegate.Remove; removing a handler that is not present leaves the
            // list as it was, and removing the last one sets the field back to null.
            remove
            {
                ElementNoFoundHandler temp = _ElementNoFoundHandlerList;
                ElementNoFoundHandler newhandler;
                do
                {
                    newhandler = temp;
                    ElementNoFoundHandler beCall = (ElementNoFoundHandler)Delegate.Remove(newhandler, value);
                    temp = System.Threading.Interlocked.CompareExchange(ref _ElementNoFoundHandlerList, beCall, newhandler);
                } while(temp != newhandler);
            }
        }

        /// <summary>
        /// Expects a root element named Application and scans the child lists of each of its
        /// children, so every form under it writes into the same package. A document without that
        /// root gives a null node, and the foreach throws NullReferenceException.
        /// </summary>
        public B1FormLanguagePackage CreateLanguagePackage(XmlDocument xml)
        {
            B1FormLanguagePackage package = new B1FormLanguagePackage();
            XmlNode node = xml.SelectSingleNode("Application");
            foreach (XmlNode item in node.ChildNodes)
            {
                InitLanguagePackage(item.ChildNodes, package);
            }
            return package;
        }

        /// <summary>
        /// Depth-first walk. Each element named form overwrites the package header fields, so with
        /// several forms the last one in document order wins. Other elements that carry a type
        /// attribute are dispatched by its value.
        /// </summary>
        private void InitLanguagePackage(XmlNodeList nodes, B1FormLanguagePackage package)
        {
            foreach (XmlNode node in nodes)
            {
                // Text and comment nodes have null Attributes and are not converted, but the child
                // check below still runs for them.
                if(node.Attributes!=null)
                    if (node.Name == "form")
                    {
                        package.Appformnumber = node.Attributes["appformnumber"] == null ? "" : node.Attributes["appformnumber"].Value;
                        package.FormType = node.Attributes["FormType"] == null ? "" : node.Attributes["FormType"].Value;
                        package.Uid = node.Attributes["uid"] == null ? "" : node.Attributes["uid"].Value;
                        package.Title = node.Attributes["title"] == null ? "" : node.Attributes["title"].Value;
                        package.Type = node.Attributes["type"] == null ? "" : node.Attributes["type"].Value;
                        package.ObjectType = node.Attributes["ObjectType"] == null ? "" : node.Attributes["ObjectType"].Value;
                        
                    }
                    else
                    {
                        // Elements without a type, such as container nodes, are not converted, but
                        // their children are still walked below.
                        string type = node.Attributes["type"] == null ? null : node.Attributes["type"].Value;
                        if (!string.IsNullOrEmpty(type))
                        {
                            switch (type)
                            {
                                // Types 4 and 8 share the caption-reading converter; 99, 121 and
                                // any unlisted type add nothing.
                                case "4":
                                    package.Items.Add(Node2Item_4(node));
                                    break;
                                case "8":
                                    package.Items.Add(Node2Item_4(node));
                                    break;
                                case "99":
                                    break;
                                case "113":
                                    package.Items.Add(Node2Item_113(node));
                                    break;
                                case "121":
                                    break;
                                case "127":
                                    package.Items.Add(Node2Item_127(node));
                                    break;
                                default:
                                    break;
                            }
                        }
                    }
                // Recursion continues after an item is converted, so an item nested in another
                // item's subtree is added as its own Item as well.
                if (node.ChildNodes.Count > 0)
                {
                    InitLanguagePackage(node.ChildNodes, package);
                }
            }
        }

        /// <summary>
        /// uid and type are read without null checks, so an element missing either throws;
        /// description falls back to "".
        /// </summary>
        private Item Node2Item_4(XmlNode node)
        {
            Item item = new Item();
            item.Uid = node.Attributes["uid"].Value;
            item.Type = node.Attributes["type"].Value;
            item.Description = node.Attributes["description"] == null ? "" : node.Attributes["description"].Value;
            InitItem_4(node.ChildNodes, item);
            return item;
        }

        /// <summary>
        /// Searches the whole subtree; each specific element with a caption overwrites the previous
        /// one, so the last one in document order wins.
        /// </summary>
        private void InitItem_4(XmlNodeList nodes, Item item)
        {
            foreach (XmlNode node in nodes)
            {
                if (node.Name == "specific")
                {
                    if (node.Attributes["caption"]!=null)
                    {
                        item.Caption = node.Attributes["caption"].Value;
                    }
                }
                if (node.ChildNodes.Count > 0)
                {
                    InitItem_4(node.ChildNodes, item);
                }
            }
        }

        private Item Node2Item_8(XmlNode node)
        {
            return Node2Item_4(node);
        }

        private Item Node2Item_99(XmlNode node)
        {
            return new Item();
        }

        /// <summary>
        /// Collects only the ValidValue entries found at specific/ValidValues/action/ValidValue
        /// directly under the item. Here description, value and the item's description attribute
        /// must all exist, or the read throws.
        /// </summary>
        private Item Node2Item_113(XmlNode node)
        {
            Item item = new Item();
            item.Uid = node.Attributes["uid"].Value;
            item.Type = node.Attributes["type"].Value;
            item.Description = node.Attributes["description"].Value;
            foreach (XmlNode action in node.SelectNodes("./specific/ValidValues/action/ValidValue"))
            {
                ValidValue vv = new ValidValue();
                vv.Value = action.Attributes["value"].Value;
                vv.Description = action.Attributes["description"].Value;
                item.ValidValues.Add(vv);
            }
            return item;
        }

        private Item Node2Item_121(XmlNode node)
        {
            return new Item();
        }

        /// <summary>
        /// Columns are collected from anywhere under the element, not only from direct children.
        /// </summary>
        private Item Node2Item_127(XmlNode node)
        {
            Item item = new Item();
            item.Uid = node.Attributes["uid"].Value;
            item.Type = node.Attributes["type"].Value;
            item.Description = node.Attributes["description"].Value;
            InitItem_127(node.ChildNodes, item);
            return item;
        }

        /// <summary>
        /// After a column is handled, recursion still descends into it, so a column element nested
        /// deeper is added as well.
        /// </summary>
        private void InitItem_127(XmlNodeList nodes, Item item)
        {
            foreach (XmlNode node in nodes)
            {
                if (node.Name == "column")
                {
                    Column column = new Column();
                    column.Uid = node.Attributes["uid"].Value;
                    column.Type = node.Attributes["type"].Value;
                    column.Title = node.Attributes["title"].Value;
                    column.Description = node.Attributes["description"].Value;
                    // Only direct ValidValues children of the column are read; if there are
                    // several, the last list replaces the earlier ones.
                    foreach (XmlNode child in node.ChildNodes)
                    {
                        if (child.Name == "ValidValues")
                        {
                            column.ValidValues = GetValidValues(child);
                        }
                    }
                    item.Columns.Add(column);
                }
                if (node.ChildNodes.Count > 0)
                {
                    InitItem_127(node.ChildNodes, item);
                }
            }
        }

        /// <summary>
        /// Returns an empty list rather than null when the node is not ValidValues. Only ValidValue
        /// children of action children count: ValidValues holding two action elements with one
        /// ValidValue each yields two entries.
        /// </summary>
        private List<ValidValue> GetValidValues(XmlNode node)
        {
            List<ValidValue> vvs = new List<ValidValue>();
            if (node.Name == "ValidValues")
            {
                foreach (XmlNode action in node.ChildNodes)
                {
                    if (action.Name == "action")
                    {
                        foreach (XmlNode child in action.ChildNodes)
                        {
                            if (child.Name == "ValidValue")
                            {
                                ValidValue validvalue = new ValidValue();
                                validvalue.Value = child.Attributes["value"].Value;
                                validvalue.Description = child.Attributes["description"].Value;
                                vvs.Add(validvalue);
                            }
                        }
                    }
                }
            }
            return vvs;
        }

        /// <summary>
        /// Changes xml in place; the package supplies the text and the document receives it.
        /// </summary>
        public void Translate(XmlDocument xml, B1FormLanguagePackage package)
        {
            TranslateByRecursion(package, xml);
        }

        /// <summary>
        /// Handles obj and, through its generic list properties, every nested object. The lookup
        /// key comes from a [Key] property, and the last one wins. Each [Translate] property adds
        /// an entry under its lowercased name holding its value and its [SubNode] element name, or
        /// "" when it has none.
        /// </summary>
        private void TranslateByRecursion(dynamic obj, XmlDocument xml)
        {
            string key = string.Empty;
            string value = string.Empty;
            Dictionary<string, string[]> attributes = new Dictionary<string, string[]>();
            List<ValidValue> validvalues = new List<ValidValue>();
            //格式为：key为属性名字，Value是一个数组，第一个元素是属性值，第2个元素是子节点名字(如果有的话)。 
            foreach (PropertyInfo p in obj.GetType().GetProperties())
            {
                // With [Key], the attribute's Element names the XML attribute to match, and the
                // property's current value is the text to look for.
                object[] obj1 = p.GetCustomAttributes(typeof(KeyAttribute), true);
                if (obj1.Length == 1)
                {
                    key = (obj1[0] as KeyAttribute).Element;
                    value = p.GetValue(obj, null) == null ? "" : p.GetValue(obj, null).ToString();
                }
                object[] obj2 = p.GetCustomAttributes(typeof(TranslateAttribute), true);
                if (obj2.Length == 1)
                {
                    string _v = p.GetValue(obj, null) == null ? "" : p.GetValue(obj, null).ToString();
                    string _key = p.Name.ToLower();
                    string _element = string.Empty;
                    object[] obj3 = p.GetCustomAttributes(typeof(SubNodeAttribute), true);
                    if (obj3.Length == 1)
                    {
                        _element = (obj3[0] as SubNodeAttribute).Element;
                    }
                    // Dictionary.Add throws on a duplicate, which two [Translate] properties whose
                    // names lowercase alike would cause.
                    attributes.Add(_key, new string[] { _v, _element });
                }
                // Lists other than List<ValidValue> are recursed item by item, so children are
                // written before this object's own node. List<ValidValue> is kept for matching by
                // value below. A null list leaves enumer null, and the foreach throws.
                if (p.PropertyType.IsGenericType)
                {
                    if (p.PropertyType != typeof(List<ValidValue>))
                    {
                        Type tinstance = p.PropertyType.GetGenericArguments()[0];
                        IEnumerable enumer = p.GetValue(obj, null) as IEnumerable;
                        foreach (var item in enumer)
                        {
                            TranslateByRecursion(item, xml);
                        }
                    }
                    else
                    {
                        validvalues = p.GetValue(obj, null) as List<ValidValue>;
                    }
                }
            }
            // The lookup matches the first element of the object's kind ("column" for a Column,
            // "item" for an Item, any element otherwise) anywhere in the document whose attribute
            // named by the last [Key] property equals that value. If no property carries [Key], key
            // stays empty and the XPath is malformed. A value containing a single quote also
            // breaks the expression.
            string elementName = obj is Column ? "column" : (obj is Item ? "item" : "*");
            XmlNode node = xml.SelectSingleNode(string.Format("//{0}[@{1}='{2}']",elementName,key,value));
            // Handlers are told about the miss, and the object is then skipped, so none of the
            // updates below run for it.
            if (node == null && _ElementNoFoundHandlerList != null)
            {
                _ElementNoFoundHandlerList(key,value);
            }
            if (node == null)
            {
                return;
            }
            #region Valid Value
            // Valid values are looked for first directly under the node, then under specific. Each
            // package entry overwrites the description of every node whose value attribute equals
            // it exactly; entries with no matching node change nothing.
            if (validvalues.Count > 0)
            {
                XmlNodeList nodes = node.SelectNodes("./ValidValues/action/ValidValue");
                if (nodes.Count == 0)
                {
                    nodes = node.SelectNodes("./specific/ValidValues/action/ValidValue");
                }
                foreach (ValidValue item in validvalues)
                {
                    foreach (XmlNode nd in nodes)
                    {
                        if (nd.Attributes["value"].Value == item.Value)
                        {
                            (nd as XmlElement).Attributes["description"].Value = item.Description;
                        }
                    }
                }
            }
            #endregion
            #region attributes
            foreach (var item in attributes)
            {
                // Caption is written to the direct child named by the [SubNode] element, and only
                // where that child already has a caption attribute, so no attribute is ever
                // created.
                if (item.Key == "caption")//特殊属性，需要定位一级子节点
                {
                    string[] items = attributes[item.Key];
                    foreach (XmlNode subnode in node.ChildNodes)
                    {
                        if (subnode.Name == items[1])
                        {
                            if (subnode.Attributes[item.Key] != null)
                                (subnode as XmlElement).Attributes[item.Key].Value = items[0];
                        }
                    }
                }
                else
                {
                    // Other keys match attribute names after lowercasing, so an entry
                    // "description" updates an attribute named Description or description. A key
                    // with no such attribute adds nothing, and setting the value of an existing
                    // attribute leaves the collection being looped over unchanged.
                    foreach (XmlAttribute attr in node.Attributes)
                    {
                        if (item.Key == attr.Name.ToLower())
                        {
                            (node as XmlElement).Attributes[attr.Name].Value = attributes[item.Key][0];
                        }
                    }
                }
            }
            #endregion
        }

        private void TranslateNode(XmlNodeList nodes, B1FormLanguagePackage package)
        {
            foreach (XmlNode node in nodes)
            {
                if (node.Name == "form")
                {
                    XmlElement element = node as XmlElement;
                    element.SetAttribute("title", "");
                }
                if (node.Name == "item")
                {
                    XmlElement element = node as XmlElement;
                    string uid = node.Attributes["uid"].Value;
                    string type = node.Attributes["type"].Value;
                    if (uid == "2")
                    {
                        element.SetAttribute("title", "啊啊啊啊啊啊啊啊啊啊啊啊啊啊啊啊啊");
                    }
                }
                if (node.ChildNodes.Count > 0)
                {
                    TranslateNode(node.ChildNodes, package);
                }
            }
        }

        /// <summary>
        /// All three named columns must exist; a missing one makes Columns[name] null, and the
        /// rename throws. After the renames the table is queried by uid only.
        /// </summary>
        public void AutoSwitchLanguage(B1FormLanguagePackage package, string excel,string sheet, string keycolumn, string valuecolumn,string descriptioncolummn)
        {
            DataTable dictionary = Utilities.ExcelToDataTable(excel, sheet);
            dictionary.Columns[keycolumn].ColumnName = "uid";
            dictionary.Columns[valuecolumn].ColumnName = "title";
            dictionary.Columns[descriptioncolummn].ColumnName = "description";
            SwitchByRecursion(package, dictionary);
        }

        /// <summary>
        /// Chooses a branch by exact runtime type: the package fans out to its items, and each item
        /// to its columns. An object of a subclass of these types matches no branch and is left
        /// unchanged.
        /// </summary>
        private void SwitchByRecursion(dynamic obj, DataTable dictionary)
        {
            if (obj.GetType() == typeof(B1FormLanguagePackage))
            {
                foreach (Item item in obj.Items)
                {
                    SwitchByRecursion(item, dictionary);
                }
            }
            else if (obj.GetType() == typeof(Item))
            {
                // The filter uses DataTable.Select syntax on the uid as reduced by
                // AnalyzeFieldName. Only a single-row match is applied; zero or duplicate rows
                // leave the item unchanged.
                string filter = string.Format("{0}='{1}'", "uid", AnalyzeFieldName(obj.Uid));
                DataRow[] rows = dictionary.Select(filter);
                if (rows.Length == 1)
                {
                    // For items the title column goes into Caption, while for columns the same
                    // column goes into Title.
                    obj.Caption = rows[0]["title"].ToString();
                    obj.Description = rows[0]["description"].ToString();
                }
                foreach (Column column in obj.Columns)
                {
                    SwitchByRecursion(column, dictionary);
                }
            }
            else if (obj.GetType() == typeof(Column))
            {
                string filter = string.Format("{0}='{1}'", "uid", AnalyzeFieldName(obj.Uid));
                DataRow[] rows = dictionary.Select(filter);
                if (rows.Length == 1)
                {
                    obj.Title = rows[0]["title"].ToString();
                    obj.Description = rows[0]["description"].ToString();
                }
            }
            else if (obj.GetType() == typeof(ValidValue))
            { }
        }

        /// <summary>
        /// Returns the text from the first underscore on, underscore included, when that underscore
        /// is not the first character: "U_Name" gives "_Name", while "_Name" and "Name" come back
        /// unchanged. A null fullname throws.
        /// </summary>
        private string AnalyzeFieldName(string fullname)
        {
            int i = fullname.IndexOf('_');
            if (i > 0)
            {
                return fullname.Substring(i);
            }
            return fullname;
        }
    }
}
