/*
 * Describes one column of an item, with its ID, type, display title, description and a list of
 * allowed values, mapped to XML attributes for the language package.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
namespace SAPBoAddonUI
{
  public class Column
  {
    public Column() {
      _validValues = new List<ValidValue>();
    }
    private List<ValidValue> _validValues;
    public List<ValidValue> ValidValues {
      get { return _validValues; }
      set { _validValues = value; }
    }


    private string _uid;
    [Key("uid")]
    [XmlAttribute("控件ID")]
    public string Uid {
      get { return _uid; }
      set { _uid = value; }
    }

    private string _type;
    [XmlAttribute("Type")]
    public string Type {
      get {
        // An unset or empty type reads back as "113", so setting "" and then reading returns
        // "113", and that value is what gets serialized.
        if (string.IsNullOrEmpty(_type)) return "113";
        else return _type; }
      set { _type = value; }
    }

    private string _title;
    [XmlAttribute("显示名称")]
    [Translate("title")]
    public string Title {
      get { return _title; }

      set { _title = value; }
    }

    private string _description;
    [Translate("description")]
    [XmlAttribute("描述")]
    public string Description {
      get { return _description; }
      set { _description = value; }
    }

    public override string ToString() {
      // Returns "" instead of null when no title is set.
      return  this.Title==null? "" : this.Title;
    }
  }
}
