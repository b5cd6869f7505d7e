/*
 * Runs the XML-to-XML Converter over a device's conf.xml with the conf2prj rules, checks a few
 * project values, then converts that project back with prj2conf. It asserts the result's root
 * element equals the starting conf.xml exactly. Each direction uses a new Converter, calls Init
 * before Convert, and takes the first output file as the result.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Resources;
using Xunit;

namespace CalraVia.Converters.XmlToXml.Tests
{
    public class ConverterTests
    {
        /// <summary>
        /// The device files are read from a devices folder beside the test assembly.
        /// </summary>
        private static readonly string DeviceFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "devices", "MH200N");

        /// <summary>
        /// Each call returns a new, uniquely named folder, so the two conversions never share
        /// files.
        /// </summary>
        private static string NewFolder()
        {
            string folder = Path.Combine(Path.GetTempPath(), "conv-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }

        [Fact]
        public void ConfToProjectAndBack()
        {
            // The resource manager holds a single line, for the key err.ConversionRulesNotValid.
            TxtResourceManager rm = new TxtResourceManager(new StringReader("err.ConversionRulesNotValid=Conversion rules not valid"));

            // as BTEsuManager.ManageConfZip: conf.xml unzipped in a temp folder, converted with conf2prj
            string confFolder = NewFolder();
            string confXml = Path.Combine(confFolder, "conf.xml");
            File.Copy(Path.Combine(DeviceFolder, "conf.xml"), confXml);
            Converter conv = new Converter();
            conv.Init(confXml, Path.Combine(DeviceFolder, "conf2prj.xml"), rm);
            // Only output[0] is read; any other output files are ignored.
            List<BTFileInfo> output = conv.Convert();
            XmlDocument prj = new XmlDocument();
            prj.Load(output[0].FullPath);

            Assert.Equal("Home", prj.SelectSingleNode("configuratore/setup/projectName").InnerText);
            Assert.Equal("192.168.1.35", prj.SelectSingleNode("configuratore/setup/ethernet/lan/addressip").InnerText);
            Assert.Equal("101", prj.SelectSingleNode("configuratore/setup/keyobjects/ko2/sysaddress").InnerText);
            Assert.Equal("Kitchen light", prj.SelectSingleNode("configuratore/dynamic_leaves/actuators/item/description").InnerText);

            // as BTEsuManager.CreateConfZip: project.xml in a temp folder, converted with prj2conf, copied to conf.xml there
            string prjFolder = NewFolder();
            string project = Path.Combine(prjFolder, "project.xml");
            string conf = Path.Combine(prjFolder, "conf.xml");
            // The project is saved as project.xml before the reverse run, which reads from that
            // path.
            prj.Save(project);
            conv = new Converter();
            conv.Init(project, Path.Combine(DeviceFolder, "prj2conf.xml"), rm);
            output = conv.Convert();
            // The output is copied to conf.xml in the same folder, and the comparison reads that
            // copy.
            File.Copy(output[0].FullPath, conf);

            XmlDocument original = new XmlDocument();
            original.Load(confXml);
            XmlDocument back = new XmlDocument();
            back.Load(conf);
            // Comparing the root's OuterXml leaves out the XML declaration, so any other
            // difference, such as element order, fails the test.
            Assert.Equal(original.DocumentElement.OuterXml, back.DocumentElement.OuterXml);

            Directory.Delete(confFolder, true);
            Directory.Delete(prjFolder, true);
        }
    }
}
