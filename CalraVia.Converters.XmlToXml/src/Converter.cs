using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Resources;

namespace CalraVia.Converters.XmlToXml
{
    /// <summary>
    /// Converts an XML document into another (a device's conf.xml into the project XML and back),
    /// driven by a conversion rules file:
    /// <code>
    /// &lt;conversion output="project.xml"&gt;
    ///     &lt;rule from="conf/lan/ip" to="configuratore/setup/ethernet/lan/addressip"/&gt;
    ///     ...
    /// &lt;/conversion&gt;
    /// </code>
    /// Each rule copies the content (text or child elements) of the source node at the XPath "from"
    /// into the element at the path "to" of the output, made as needed, in the order of the rules;
    /// a rule whose source node is absent is skipped. All "to" paths start with the same root element.
    /// The output is written in the folder "converted" beside the source file.
    /// </summary>
    public class Converter
    {
        #region Private Members
        private const string OutputFolderName = "converted";

        private XmlDocument _source;
        private XmlDocument _rules;
        private string _sourceFile;
        private TxtResourceManager _rm;
        #endregion

        #region Public Methods
        /// <summary>
        /// Load the document to convert and the conversion rules.
        /// </summary>
        /// <param name="xmlFile">Document to convert</param>
        /// <param name="rulesFile">Conversion rules</param>
        /// <param name="rm">Strings of the application (error messages)</param>
        public void Init(string xmlFile, string rulesFile, TxtResourceManager rm)
        {
            _rm = rm;
            _sourceFile = xmlFile;
            _source = new XmlDocument();
            _source.Load(xmlFile);
            _rules = new XmlDocument();
            _rules.Load(rulesFile);
            if (_rules.DocumentElement.Name != "conversion" || string.IsNullOrEmpty(_rules.DocumentElement.GetAttribute("output")))
                throw new BTException(_rm.GetString("err.ConversionRulesNotValid"));
        }

        /// <summary>
        /// Convert the document.
        /// </summary>
        /// <returns>The converted file</returns>
        public List<BTFileInfo> Convert()
        {
            XmlDocument output = new XmlDocument();
            output.AppendChild(output.CreateXmlDeclaration("1.0", "utf-8", null));

            foreach (XmlElement rule in _rules.DocumentElement.SelectNodes("rule"))
            {
                XmlNode from = _source.SelectSingleNode(rule.GetAttribute("from"));
                if (from == null)
                    continue;

                XmlElement to = GetOrCreateElement(output, rule.GetAttribute("to"));
                if (from is XmlElement)
                    to.InnerXml = from.InnerXml;
                else
                    to.InnerText = from.Value;
            }

            string outputFolder = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(_sourceFile)), OutputFolderName);
            Directory.CreateDirectory(outputFolder);
            string outputFile = Path.Combine(outputFolder, _rules.DocumentElement.GetAttribute("output"));
            output.Save(outputFile);

            return new List<BTFileInfo> { new BTFileInfo(outputFile, null) };
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// The element at a path "a/b/c" of the document, made (with its parents) when absent.
        /// </summary>
        private XmlElement GetOrCreateElement(XmlDocument document, string path)
        {
            string[] names = path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
            if (document.DocumentElement == null)
                document.AppendChild(document.CreateElement(names[0]));
            else if (document.DocumentElement.Name != names[0])
                throw new BTException(_rm.GetString("err.ConversionRulesNotValid"));

            XmlElement current = document.DocumentElement;
            for (int i = 1; i < names.Length; i++)
            {
                XmlElement next = current[names[i]];
                if (next == null)
                    next = (XmlElement)current.AppendChild(document.CreateElement(names[i]));
                current = next;
            }
            return current;
        }
        #endregion
    }
}
