/*
 * Reads a sample .mhz project through a BabelFishManager subclass that repeats the first part of
 * the data import. It gathers key objects of three kinds, picks one of kind 61, and reads that
 * object's children. Variant saves copies of the sample with one root attribute changed, so the
 * test can show that a project that is not validated, or not of DESIGN type, leaves both lists
 * null.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using calravia.common.babelfishreader.parse;
using CalraVia.GUIDirector.BabelFishDataImport;
using Xunit;
using Object = calravia.common.babelfishreader.parse.Object;

namespace CalraVia.BaseLibs.Tests
{
    public class BabelFishReaderTests
    {
        /// <summary>
        /// Reads the project as BabelFishManagerMH200N.ManageDataImport does, up to the choice of the KO 61.
        /// </summary>
        private class ImportReads : BabelFishManager
        {
            /// <summary>
            /// Both lists stay null unless the project passes the checks in ManageDataImport; the
            /// refusal asserts rely on that.
            /// </summary>
            internal List<Object> KObjects;
            internal List<Object> Children;

            /// <summary>
            /// Temp folders, "en", an empty XmlDocument and null are enough for OpenProject and the
            /// reads done here.
            /// </summary>
            internal ImportReads() : base(Path.GetTempPath(), 0, Path.GetTempPath(), "en", new XmlDocument(), null)
            {
            }

            internal override void ManageDataImport()
            {
                // Returns before any list is created if there is no reader, the project is not
                // validated, or its type is not DESIGN.
                if (_babelFishReader == null || !_babelFishReader.IsPrjValidated()
                    || _babelFishReader.GetPrjType() != (int)PrjType.DESIGN)
                    return;

                KObjects = new List<Object>();
                // The order of the AddRange calls fixes the order the test expects: 127s first,
                // then 150s, then 61s.
                KObjects.AddRange(_babelFishReader.GetObjectsByKObj(127));
                KObjects.AddRange(_babelFishReader.GetObjectsByKObj(150));
                KObjects.AddRange(_babelFishReader.GetObjectsByKObj(61));
                // Takes the first kind-61 object whose IDItem no kind-127 object shares. First
                // throws if no object qualifies.
                Object ko61 = KObjects.First(o => o.KeyObject.Equals("61")
                    && !KObjects.Any(other => other.IDItem.Equals(o.IDItem) && other.KeyObject.Equals("127")));
                // ObjectId is a string and is parsed here, so a non-numeric id throws.
                Children = _babelFishReader.GetChildObjects(int.Parse(ko61.ObjectId), true);
            }
        }

        /// <summary>
        /// The sample sits under a babelfish folder beside the test assembly.
        /// </summary>
        private static readonly string Sample = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "babelfish", "sample.mhz");

        /// <summary>
        /// Asserts the open before importing, so a file that cannot be opened fails here rather
        /// than showing up as null lists.
        /// </summary>
        private static ImportReads Import(string mhzFile)
        {
            ImportReads import = new ImportReads();
            Assert.True(import.OpenProject(mhzFile));
            import.ManageDataImport();
            return import;
        }

        /// <summary>
        /// Loads the sample, overwrites one attribute of the root element and saves the result
        /// under a unique temp name, returning that path.
        /// </summary>
        private static string Variant(string attribute, string value)
        {
            XmlDocument mhz = new XmlDocument();
            mhz.Load(Sample);
            mhz.DocumentElement.SetAttribute(attribute, value);
            string file = Path.Combine(Path.GetTempPath(), "babelfish-" + Guid.NewGuid().ToString("N") + ".mhz");
            mhz.Save(file);
            return file;
        }

        [Fact]
        public void DesignProjectGivesKeyObjectsAndChildren_OthersRefused()
        {
            ImportReads import = Import(Sample);

            // The sample holds one kind-127 object and two objects each of kinds 150 and 61.
            Assert.Equal(new[] { "127", "150", "150", "61", "61" }, import.KObjects.Select(o => o.KeyObject));
            Object ko61 = import.KObjects.Single(o => o.ObjectId == "11");
            Assert.Equal("1", ko61.IDItem);
            Assert.Equal("Home", ko61.UserDescription);
            // Key configuration values are read through the KeyConfObjectList cast; the hashtable
            // gives the same data by key.
            Assert.Equal("101", ((KeyConfObjectList)ko61).getKeyConfValue("SYSADDRESS"));
            Assert.Equal("00:03:50:11:22:33", ko61.KeyConfObjectHashtable["MAC_ADDRESS"].ToString());

            Assert.Equal(new[] { "6", "165", "128" }, import.Children.Select(o => o.KeyObject));
            Object garden = import.Children[2];
            Assert.Equal("0", garden.I1);
            Assert.Equal("1", garden.I2);
            // The two-argument form passes a default value alongside the key.
            Assert.Equal("3", ((KeyConfObjectList)garden).getKeyConfValue("PL", ""));
            Assert.Equal("0", ((KeyConfObjectList)garden).getKeyConfValue("G1", "0"));

            // Each variant changes only one root attribute, so each refusal is traced to that
            // attribute.
            Assert.Null(Import(Variant("validated", "false")).KObjects);
            Assert.Null(Import(Variant("type", "INSTALLATION")).KObjects);
        }
    }
}
