/*
 * Holds a form's translatable text as a tree of form attributes and a list of Item objects, each
 * of which carries its own Column and ValidValue lists. Conversion to and from XML goes through
 * ObjectToXML. ToString produces the XML text, SaveTo parses that text and writes it to a file,
 * and LoadFrom reads a file back into a new package.
 */
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace SAPBoAddonUI {  
  public class B1FormLanguagePackage {
    private string _appformnumber;
    /// <summary>
    /// 窗口编号
    /// </summary>
    [XmlAttribute("Appformnumber")]
    public string Appformnumber {
      get { return _appformnumber; }
      set { _appformnumber = value; } }

    private string _FormType;

    /// <summary>
    /// 窗体类型
    /// </summary>
    [XmlAttribute("FormType")]
    public string FormType {
      get { return _FormType; }
      set { _FormType = value; } }


    private string _type;
    /// <summary>
    /// 用户窗口 
    /// </summary>
    [Key("type")]
    [XmlAttribute("Type")]
    public string Type {
      get { return _type; }
      set { _type = value; } }

    private string _uid;
    /// <summary>
    /// FormUID
    /// </summary>
    [XmlAttribute("Uid")]
    public string Uid {
      get { return _uid; }
      set { _uid = value; } }


    private string _title;
    /// <summary>
    /// 窗体标题
    /// </summary>
    [XmlAttribute("窗体标题")]
    [Translate("title")]    
    public string Title {
      get { return _title; }
      set { _title = value; } }

    private string _ObjectType;
    /// <summary>
    /// 是否单据
    /// </summary>
    [XmlAttribute("ObjectType")]
    public string ObjectType {
      get { return _ObjectType; }
      set { _ObjectType = value; } }

    /// <summary>
    /// Items starts as an empty list so a new package can take items at once, though the setter can
    /// still replace it with null.
    /// </summary>
    public B1FormLanguagePackage()
    {
        _items = new List<Item>();
    }

    private List<Item> _items;
    public List<Item> Items {
      get { return _items; }
      set { _items = value; } }


    /// <summary>
    /// 把对象保存为XML格式字符串 
    /// </summary>
    /// <returns></returns>
    public override string ToString() {
      // The returned string is whatever FromObjectToXML produces for this object, so SaveTo
      // depends on it being well-formed XML.
      ObjectToXML<B1FormLanguagePackage> VXML = new ObjectToXML<B1FormLanguagePackage>();      
      return VXML.FromObjectToXML(this);
    }

    /// <summary>
    /// 把对象保存到文件
    /// </summary>
    /// <param name="file"></param>
    public void SaveTo(string file) {
       XmlDocument xmlDoc = new XmlDocument();
       // Parsing the string first means text that is not well-formed XML throws an XmlException
       // here, before any file is written.
       xmlDoc.LoadXml(this.ToString());
       xmlDoc.Save(file);
    }

    public B1FormLanguagePackage LoadFrom(string file)
    {
      XmlDocument xmlDoc = new XmlDocument();
      // With no resolver, external DTDs or entities referenced by the file are not fetched while
      // it loads.
      xmlDoc.XmlResolver = null;
      xmlDoc.Load(file);
      ObjectToXML<B1FormLanguagePackage> VXML = new ObjectToXML<B1FormLanguagePackage>();
      // Builds and returns a new package from the file's XML, leaving the instance this is called
      // on unchanged.
      return VXML.FromXMLToObject(xmlDoc.InnerXml);
    }  

  }  
}
