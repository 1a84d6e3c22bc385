/*
 * Checks Translater in both directions on the form document that Form builds.
 * CreateLanguagePackage reads the form's title, type and each item's caption, valid values and
 * matrix columns into a B1FormLanguagePackage, and Translate writes a package's texts back into a
 * form. A package round-tripped through SaveTo and LoadFrom must still translate. An entry whose
 * uid the form lacks is reported through ElementNoFoundEvent instead of being written.
 */
using System.Collections.Generic;
using System.IO;
using System.Xml;
using SAPBoAddonUI;
using Xunit;

public class TranslaterTests
{
    /// <summary>
    /// The three items carry the three kinds of text a package holds: a specific caption,
    /// ValidValue descriptions and column titles.
    /// </summary>
    const string FormXml =
        "<Application><forms><action type=\"add\">" +
        "<form appformnumber=\"PELVIVIO_Port\" FormType=\"PELVIVIO_Port\" type=\"0\" uid=\"F1\" title=\"Port\" ObjectType=\"PELVIVIO_PORT\"><items><action type=\"add\">" +
        "<item uid=\"1\" type=\"4\"><specific caption=\"OK\"/></item>" +
        "<item uid=\"cbType\" type=\"113\" description=\"Type\"><specific><ValidValues><action type=\"add\">" +
        "<ValidValue value=\"S\" description=\"Sea\"/><ValidValue value=\"A\" description=\"Air\"/></action></ValidValues></specific></item>" +
        "<item uid=\"mtx\" type=\"127\" description=\"Lines\"><specific><columns><action type=\"add\">" +
        "<column uid=\"Code\" type=\"16\" title=\"Code\" description=\"\"/></action></columns></specific></item>" +
        "</action></items></form></action></forms></Application>";

    static XmlDocument Form()
    {
        XmlDocument xml = new XmlDocument();
        xml.LoadXml(FormXml);
        return xml;
    }

    [Fact]
    public void CreateLanguagePackageReadsFormCaptionsValidValuesAndColumns()
    {
        B1FormLanguagePackage package = new Translater().CreateLanguagePackage(Form());

        Assert.Equal("Port", package.Title);
        Assert.Equal("PELVIVIO_Port", package.FormType);
        // Items keep the document order of the item elements.
        Assert.Equal(new[] { "1", "cbType", "mtx" }, package.Items.ConvertAll(i => i.Uid));
        Assert.Equal("OK", package.Items[0].Caption);
        Assert.Equal("Air", package.Items[1].ValidValues[1].Description);
        Assert.Equal("Code", package.Items[2].Columns[0].Title);
    }

    [Fact]
    public void SavedAndLoadedPackageTranslatesTheForm()
    {
        Translater translater = new Translater();
        B1FormLanguagePackage package = translater.CreateLanguagePackage(Form());
        package.Title = "港口";
        package.Items[0].Caption = "确定";
        package.Items[1].ValidValues[0].Description = "海运";
        package.Items[2].Columns[0].Title = "代码";
        // The edited package goes through a temporary file into a new package, so Translate sees
        // only what SaveTo wrote; LoadFrom returns the package it filled.
        string file = Path.GetTempFileName();
        package.SaveTo(file);

        XmlDocument form = Form();
        translater.Translate(form, new B1FormLanguagePackage().LoadFrom(file));

        Assert.Equal("港口", form.SelectSingleNode("//form/@title").Value);
        Assert.Equal("确定", form.SelectSingleNode("//item[@uid='1']/specific/@caption").Value);
        Assert.Equal("海运", form.SelectSingleNode("//ValidValue[@value='S']/@description").Value);
        // Air stays because the entry for A still holds the text read from the form.
        Assert.Equal("Air", form.SelectSingleNode("//ValidValue[@value='A']/@description").Value);
        Assert.Equal("代码", form.SelectSingleNode("//column[@uid='Code']/@title").Value);
    }

    [Fact]
    public void ItemMissingFromTheFormRaisesElementNoFound()
    {
        Translater translater = new Translater();
        B1FormLanguagePackage package = translater.CreateLanguagePackage(Form());
        package.Items[0].Uid = "gone";
        package.Items[0].Caption = "确定";
        List<string> missing = new List<string>();
        translater.ElementNoFoundEvent += (key, value) => missing.Add(key + "=" + value);

        XmlDocument form = Form();
        translater.Translate(form, package);

        // Exactly one event fires, with key uid and value gone, so cbType and mtx were found; item
        // 1 keeps OK because no entry names it now.
        Assert.Equal(new[] { "uid=gone" }, missing);
        Assert.Equal("OK", form.SelectSingleNode("//item[@uid='1']/specific/@caption").Value);
    }
}
