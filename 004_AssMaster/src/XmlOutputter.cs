/*
 * Holds one output document whose single QError element keeps the level, number and description
 * most recently set; Save writes the whole document.
 */
using System.IO;
using System.Xml.Linq;

namespace PXMLPackager3
{
    /// <summary>
    /// Collects the program's XML output: the last error recorded by a QError.
    /// </summary>
    public class XmlOutputter
    {
        private readonly XElement qError = new XElement("QError");
        private readonly XDocument document;

        public XmlOutputter()
        {
            document = new XDocument(new XElement("Output", qError));
        }

        public void SetQErrorLevel(int level)
        {
            // SetElementValue adds the child on first use and replaces its value after that, so
            // each new error overwrites the last one's field.
            qError.SetElementValue("Level", level);
        }

        public void SetQErrorNumber(int number)
        {
            qError.SetElementValue("Number", number);
        }

        public void SetQErrorDescription(string description)
        {
            qError.SetElementValue("Description", description);
        }

        public void Save(TextWriter writer)
        {
            document.Save(writer);
        }
    }
}
