/*
 * Checks that QError and terror write their values into the QError element of the XmlOutputter,
 * and that rr.xr drops a message's number.
 */
using System.IO;
using System.Xml.Linq;
using AssMaster;
using ClassLibrary1;
using PXMLPackager3;
using Xunit;

public class AssMasterTests
{
    private static XElement QErrorXml(XmlOutputter xo)
    {
        var writer = new StringWriter();
        xo.Save(writer);
        // Saving and reparsing means the assertions see exactly what Save writes.
        return XDocument.Parse(writer.ToString()).Root.Element("QError");
    }

    [Fact]
    public void QErrorPassesItsValuesToTheXmlOutput()
    {
        var xo = new XmlOutputter();

        // The argument order is level, description, number: here 3, "bad input", 42.
        var error = new QError(3, "bad input", 42, xo);

        var xml = QErrorXml(xo);
        Assert.Equal("3", xml.Element("Level").Value);
        Assert.Equal("42", xml.Element("Number").Value);
        Assert.Equal("bad input", xml.Element("Description").Value);
        Assert.Equal("bad input", error.ShowReason);
    }

    [Fact]
    public void TerrorThrowsAQErrorRecordedInTheXml()
    {
        var xo = new XmlOutputter();

        var error = Assert.Throws<QError>(() => uu.terror("the file is missing", xo));

        Assert.Equal("the file is missing", error.ShowReason);
        Assert.Equal(uu.TerrorLevel, error.QErrorLevel);
        Assert.Equal("the file is missing", QErrorXml(xo).Element("Description").Value);
        // terror passes no number, and the number it records reads 0.
        Assert.Equal("0", QErrorXml(xo).Element("Number").Value);
    }

    [Fact]
    public void XrReturnsTheMessageAfterItsNumber()
    {
        // Everything up to and including the first underscore is removed.
        Assert.Equal("An error occurred, {0}", rr.xr("512_An error occurred, {0}"));
    }
}
