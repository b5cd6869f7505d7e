using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;
using calravia.common.babelfishreader.parse;
using Object = calravia.common.babelfishreader.parse.Object;

namespace BabelFish.ReaderCore
{
    /// <summary>
    /// Reads a BabelFish project (.mhz): an XML document
    /// <c>babelfish[@type,@validated]/object[@oid,@iditem,@kobj,@descr,@i1,@i2]/{keyconf[@name,@value], object...}</c>,
    /// where an object's child objects are the object elements nested in it.
    /// </summary>
    public class BabelFishReader
    {
        #region Private Members
        private const string RootName = "babelfish";
        private const string ObjectName = "object";
        private const string KeyConfName = "keyconf";

        private readonly XmlDocument _project;
        #endregion

        #region Constructor
        /// <summary>
        /// Open a .mhz project.
        /// </summary>
        /// <exception cref="System.FormatException">The file is not a BabelFish project.</exception>
        public BabelFishReader(string mhzFile)
        {
            _project = new XmlDocument();
            _project.Load(mhzFile);
            if (_project.DocumentElement == null || _project.DocumentElement.Name != RootName)
                throw new FormatException(string.Format("{0} is not a BabelFish project", mhzFile));
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// True when the project has been validated.
        /// </summary>
        public bool IsPrjValidated()
        {
            return string.Equals(_project.DocumentElement.GetAttribute("validated"), "true", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Type of the project, as the int of a PrjType.
        /// </summary>
        public int GetPrjType()
        {
            PrjType type;
            if (!Enum.TryParse(_project.DocumentElement.GetAttribute("type"), true, out type) || !Enum.IsDefined(typeof(PrjType), type))
                type = PrjType.UNDEFINED;

            return (int)type;
        }

        /// <summary>
        /// All the objects of the project with the given key object.
        /// </summary>
        public List<Object> GetObjectsByKObj(int kObj)
        {
            List<Object> objects = new List<Object>();
            string kObjText = kObj.ToString(CultureInfo.InvariantCulture);
            foreach (XmlElement element in _project.GetElementsByTagName(ObjectName))
            {
                if (element.GetAttribute("kobj") == kObjText)
                    objects.Add(ReadObject(element));
            }
            return objects;
        }

        /// <summary>
        /// The child objects of the object with the given id; with recursive, their children too.
        /// </summary>
        public List<Object> GetChildObjects(int objectId, bool recursive)
        {
            List<Object> objects = new List<Object>();
            string oidText = objectId.ToString(CultureInfo.InvariantCulture);
            foreach (XmlElement element in _project.GetElementsByTagName(ObjectName))
            {
                if (element.GetAttribute("oid") == oidText)
                {
                    AddChildObjects(element, recursive, objects);
                    break;
                }
            }
            return objects;
        }
        #endregion

        #region Private Methods
        private static void AddChildObjects(XmlElement parent, bool recursive, List<Object> objects)
        {
            foreach (XmlNode node in parent.ChildNodes)
            {
                XmlElement child = node as XmlElement;
                if (child == null || child.Name != ObjectName)
                    continue;

                objects.Add(ReadObject(child));
                if (recursive)
                    AddChildObjects(child, true, objects);
            }
        }

        private static Object ReadObject(XmlElement element)
        {
            Object obj = new Object
            {
                ObjectId = element.GetAttribute("oid"),
                IDItem = element.HasAttribute("iditem") ? element.GetAttribute("iditem") : null,
                KeyObject = element.GetAttribute("kobj"),
                UserDescription = element.GetAttribute("descr"),
                I1 = element.GetAttribute("i1"),
                I2 = element.GetAttribute("i2")
            };
            foreach (XmlNode node in element.ChildNodes)
            {
                XmlElement keyConf = node as XmlElement;
                if (keyConf != null && keyConf.Name == KeyConfName)
                    obj.KeyConfObjectHashtable[keyConf.GetAttribute("name")] = keyConf.GetAttribute("value");
            }
            return obj;
        }
        #endregion
    }
}
