/*
 * Holds one allowed value and its translatable description.
 */
using System.Xml.Serialization;
namespace SAPBoAddonUI {
  public class ValidValue {
    private string _value;
    [XmlAttribute("Value")]
    public string Value {
      get { return _value; }
      set { _value = value; }
    }

    private string _description;
    [XmlAttribute("描述")]
    [Translate("description")]
    public string Description {
      get { return _description; }
      set { _description = value; }
    }


    public override string ToString() {
      // Value "Y" with Description "Yes" gives "Y - Yes". A null part formats as empty, as in "Y -
      // ".
      return string.Format("{0} - {1}", this.Value, this.Description); 
    }
  }
}
