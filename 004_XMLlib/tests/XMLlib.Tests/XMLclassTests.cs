using XMLlib;
using Xunit;

public class XMLclassTests
{
    [Fact]
    public void ReadsBackTheRecordItWrites()
    {
        var objXml = new XMLclass();
        objXml.BeginRecord();
        objXml.BeginBlock("message_list");
        objXml.BeginBlock("message", "id", "A1");
        objXml.AddElement("subject", "Fish & chips");
        objXml.AddOptionalElement("cc", "");
        objXml.EndBlock();
        objXml.AddElement("count", "1");
        objXml.EndBlock();

        XMLelement objList = new XMLclass().Parse(objXml.EndRecord());
        Assert.Equal("message_list", objList.strName);
        Assert.Single(objList.Elements("message"));
        Assert.Equal("A1", objList.AttributeOf("message", "id"));
        Assert.Equal("Fish &amp; chips", objList.Find("message").ValueOf("subject"));
        Assert.Equal("", objList.Find("message").ValueOf("cc", ""));
        Assert.Equal(1, objList.intValueOf("count"));
    }

    [Fact]
    public void MissingValuesFallBackToTheDefault()
    {
        XMLelement objRoot = new XMLclass().Parse("<?xml version=\"1.0\"?><a><n>x</n></a>");
        Assert.Equal(7, objRoot.intValueOf("n", 7));
        Assert.Equal("d", objRoot.ValueOf("b", "d"));
        Assert.Null(objRoot.Find("b"));
    }

    // An empty element ends where it stands, and a CDATA section is the value of its element.
    [Fact]
    public void EmptyElementKeepsItsSiblingsAndCDataIsTheValue()
    {
        XMLelement objRoot = new XMLclass().Parse("<form><cc/><subject><![CDATA[Hello]]></subject></form>");
        Assert.Equal(2, objRoot.lstElements.Count);
        Assert.Equal("Hello", objRoot.ValueOf("subject"));
    }

    // XML cut short gives no tree, which callers report as a bad file.
    [Fact]
    public void TruncatedXmlGivesNoTree()
    {
        Assert.Null(new XMLclass().Parse("<a><n>x</n><b>"));
    }
}
