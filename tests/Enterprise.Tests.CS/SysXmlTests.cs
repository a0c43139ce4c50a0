/*
 * Exercises the dorrador.Sys.Xml DOM wrapper, its XSLT wrapper and the XmlFunctions helpers on
 * small in-memory XML strings, mostly the shared Order sample. Load parses a string and fails the
 * test at once if parsing fails, so later assertions never run against an empty document. The
 * tests use no database or session and do not depend on each other.
 */
using System.Collections.Generic;
using System.IO;
using System.Text;
using dorrador.Sys.Xml;
using Xunit;
using XmlDocument = dorrador.Sys.Xml.XmlDocument;
using XmlNode = dorrador.Sys.Xml.XmlNode;

// 161 dorrador.Sys.Xml: the DOM wrapper, the XSLT wrapper and the static XML helpers.
public class SysXmlTests
{
    /// <summary>
    /// Holds two Item elements and an empty Note, which the tests use for ordering, indexing and
    /// empty text.
    /// </summary>
    const string Order = "<Order id=\"7\"><Item no=\"1\">Bolt</Item><Item no=\"2\">Nut</Item><Note/></Order>";

    static XmlDocument Load(string sXml)
    {
        var doc = new XmlDocument();
        Assert.True(doc.loadXML(sXml));
        return doc;
    }

    [Fact]
    public void DocumentSelectsWalksAndBuildsNodes()
    {
        var doc = new XmlDocument();
        Assert.True(doc.load(new MemoryStream(Encoding.UTF8.GetBytes(Order))));
        Assert.Equal("7", doc.documentElement.getAttribute("id"));
        XmlNodeList items = doc.selectNodes("//Item");
        Assert.Equal(2, items.length);
        Assert.Equal("Nut", items[1].text);
        Assert.Null(items[5]);
        // nextNode walks the list from the start and ends with null. The foreach below still
        // yields both items after that cursor is used up.
        Assert.Equal("Bolt", items.nextNode.text);
        Assert.Equal("Nut", items.nextNode.text);
        Assert.Null(items.nextNode);
        var nos = new List<string>();
        foreach (XmlNode n in items)
            nos.Add(n.attributes().getNamedItem("no").text);
        Assert.Equal(new[] { "1", "2" }, nos);

        XmlNode item = doc.createElement("Item");
        item.text = "Washer & Co";
        XmlNode no = doc.createAttribute("no");
        no.text = "3";
        item.attributes().setNamedItem(no);
        // The new item goes in before Note, so it becomes the third Item. Serializing escapes its
        // ampersand and writes the empty Note as <Note />.
        doc.documentElement.InsertBefore(item, doc.selectSingleNode("/Order/Note"));
        Assert.Equal("<Order id=\"7\"><Item no=\"1\">Bolt</Item><Item no=\"2\">Nut</Item><Item no=\"3\">Washer &amp; Co</Item><Note /></Order>", doc.xml);
        Assert.Equal("Nut", doc.selectSingleNode("//Item[@no='3']").previousSibling().text);
    }

    [Fact]
    public void DocumentReportsParseErrorsAndDropsControlCharacters()
    {
        var doc = new XmlDocument();
        Assert.False(doc.loadXML(""));
        Assert.Equal("Empty XML String", doc.parseError.reason);
        Assert.False(doc.loadXML("<a><b></a>"));
        Assert.Contains("XmlException", doc.parseError.reason);
        Assert.False(doc.load("/nonexistent/file.xml"));
        // The control characters U+0001 and U+001F are dropped on load, leaving only x and y.
        Assert.Equal("xy", Load("<a>x\u0001y\u001f</a>").text);
    }

    [Fact]
    public void NamespacedQueriesUseTheDocumentsPrefixes()
    {
        var doc = Load("<r xmlns=\"urn:x\"><v>1</v></r>");
        // The document uses a default namespace, so a path without prefixes finds nothing until
        // AddNamespace binds a prefix to that namespace.
        Assert.Null(doc.selectSingleNode("/r/v"));
        doc.AddNamespace("x", "urn:x");
        Assert.Equal("1", doc.selectSingleNode("/x:r/x:v").text);
        Assert.Equal("1", doc.documentElement.selectSingleNodeNamespace("x:v", doc).text);
    }

    [Fact]
    public void XslTransformWritesTheStylesheetsOutput()
    {
        var xsl = new XslTransform();
        Assert.True(xsl.load(Load("<xsl:stylesheet version=\"1.0\" xmlns:xsl=\"http://www.w3.org/1999/XSL/Transform\"><xsl:output method=\"text\"/>"
            + "<xsl:template match=\"/\"><xsl:for-each select=\"//Item\"><xsl:value-of select=\"@no\"/>=<xsl:value-of select=\".\"/>;</xsl:for-each></xsl:template></xsl:stylesheet>")));
        // The text-output stylesheet writes no=text; for each Item, in document order.
        Assert.Equal("1=Bolt;2=Nut;", xsl.transform(Load(Order)));
        Assert.Null(xsl.parseError);
    }

    [Fact]
    public void XslTransformReportsABadStylesheet()
    {
        var xsl = new XslTransform();
        // An unknown element in the XSLT namespace makes load fail and fills in parseError.
        Assert.False(xsl.load(Load("<xsl:stylesheet version=\"1.0\" xmlns:xsl=\"http://www.w3.org/1999/XSL/Transform\"><xsl:bogus/></xsl:stylesheet>")));
        Assert.NotNull(xsl.parseError.reason);
    }

    [Fact]
    public void XmlTextIsReadByNameIgnoringCase()
    {
        // The lookup ignores case, so "item" finds the first Item. Both the empty Note and the
        // unparsable string give the default.
        Assert.Equal("Bolt", XmlFunctions.gsGetXMLText(Order, "item"));
        Assert.Equal("none", XmlFunctions.gsGetXMLText(Order, "Note", "none"));
        Assert.Equal("none", XmlFunctions.gsGetXMLText("<broken", "Note", "none"));
        // The sub-node path is XPath, so Item[2] is the second item, counting from 1.
        Assert.Equal("Nut", XmlFunctions.gsGetXMLSubNodeText(Load(Order).documentElement, "Item[2]"));
        Assert.Equal(5, XmlFunctions.glGetXMLTextValue("<p><n>5</n></p>", "n"));
        string[,] rows = null;
        Assert.True(XmlFunctions.gbConvertXML2Array(Order, ref rows));
        // Each child of the root becomes a row of name and text. Attributes are dropped, and an
        // empty element gives an empty text.
        Assert.Equal(new[,] { { "Item", "Bolt" }, { "Item", "Nut" }, { "Note", "" } }, rows);
    }

    [Fact]
    public void EncodingAndEncryptionRoundTrip()
    {
        const string s = "a<b>&'\"ä";
        // The extended encoding also writes the non-ASCII letter as a decimal character reference.
        Assert.Equal("a&lt;b&gt;&amp;&apos;&quot;&#228;", XmlFunctions.gsXMLEncodeEx(s));
        Assert.Equal(s, XmlFunctions.gsXMLDecode(XmlFunctions.gsXMLEncode(s)));
        Assert.Equal("<n>a&amp;b</n>", XmlFunctions.gsGetNodeText("n", "a&b").TrimEnd());
        string sCrypted = XmlFunctions.gsXMLEncrypt(s, "k3y");
        Assert.StartsWith("<wfXML>", sCrypted);
        Assert.Equal(s, XmlFunctions.gsXMLDecrypt(sCrypted, "k3y"));
        Assert.Equal(s, XmlFunctions.gsXMLDecrypt(XmlFunctions.gsXMLEncrypt(s, "", false), null, true));
    }

    [Fact]
    public void ClauseIsBuiltFromTheFilledParameters()
    {
        string sXml = "<p><Name>O'Neil</Name><Qty>3</Qty><From>2024-12-31</From><To>2024-12-31</To><All>0</All></p>";
        // Each part has the form name:clause. $1 takes the parameter's value with its quotes
        // doubled, and a part whose parameter is absent (Missing) is left out. $Date$ writes From
        // as yyyymmdd, and $DateAdd$ writes the day after To, so d < that value keeps the whole To
        // day. All = 0 keeps its part, with $DivisionNr$ left as it stands.
        Assert.Equal("Name = 'O''Neil' AND Qty > 3 AND d >= '20241231' AND d < '20250101' AND Div = $DivisionNr$",
            XmlFunctions.gsBuildClauseFromXML("Name:Name = '$1';Qty:Qty > $1;Missing:X = $1;From:d >= $Date$;To:d < $DateAdd$;All:Div = $AllDivisions$", sXml));
        // A true All drops its part, and with no other part the clause is empty.
        Assert.Equal("", XmlFunctions.gsBuildClauseFromXML("All:Div = $AllDivisions$", "<p><All>True</All></p>"));
    }

    // A CDATA node keeps the text as it is, and the indented form starts with the document.
    [Fact]
    public void CDataTextAndIndentedXmlKeepTheirCharacters()
    {
        Assert.Equal("a<b>&'\"", Load(XmlFunctions.gsGetNodeTextCData("n", "a<b>&'\"")).documentElement.text);
        Assert.Equal('<', Load(Order).formatedXml[0]);
    }

    [Fact]
    public void DialogXmlLosesControlPrefixes()
    {
        string sRet = XmlFunctions.gsXmlConvertFromDialog("<d><txtName>A&amp;B</txtName><chkActive>1</chkActive><Grp><cboA>x</cboA><b>y</b></Grp></d>");
        var doc = Load(sRet);
        Assert.Equal("Values", doc.documentElement.nodeName);
        Assert.Equal("A&B", doc.selectSingleNode("/Values/Name").text);
        Assert.Equal("1", doc.selectSingleNode("/Values/Active").text);
        // Spaces and line breaks are removed, so only the texts of Grp's children, x and y, are
        // compared.
        Assert.Equal("xy", doc.selectSingleNode("/Values/Grp").text.Replace(" ", "").Replace("\r", "").Replace("\n", ""));
        Assert.NotNull(doc.selectSingleNode("/Values/Grp/A"));
    }
}
