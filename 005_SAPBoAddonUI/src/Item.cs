/*
 * Describes one form control with its ID, type, caption and description, and its own Column and
 * ValidValue lists. The constructor starts both lists empty so they can be filled at once.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
namespace SAPBoAddonUI {   
  public class Item   {
    public Item() {
      _columns = new List<Column>();
      _validValues = new List<ValidValue>();
    }

    private List<Column> _columns;
    public List<Column> Columns {
      get { return _columns; }
      set { _columns = value; } }

    private List<ValidValue> _validValues;
    public List<ValidValue> ValidValues {
      get { return _validValues; }
      set { _validValues = value; } }

    private string _uid;
    [Key("uid")]
    [XmlAttribute("控件ID")]
    public string Uid {
      get { return _uid; }
      set { _uid = value; } }

    private string _type;
    /// <summary>
    /// Unlike Column.Type, this property has no default, so an unset type reads back as null.
    /// </summary>
    [XmlAttribute("Type")]
    public string Type {
      get { return _type; }
      set { _type = value; } }

    private string _caption;
    [SubNode("specific")]
    [XmlAttribute("显示名称")]
    [Translate("caption")]
    public string Caption {
      get { return _caption; }
      set { _caption = value; } }


    private string _description;
    [Translate("description")]
    [XmlAttribute("描述")]
    public string Description {
      get { return _description; }
      set { _description = value; } }

    public override string ToString() {
      // Returns "" rather than null when Caption is unset.
      return this.Caption==null? "" :this.Caption;
    }

  }
}
