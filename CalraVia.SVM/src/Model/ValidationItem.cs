using System;
using System.Xml;

namespace CalraVia.SVM.Model
{
    /// <summary>
    /// A project of the plant to validate: its device type, its XML and its guid.
    /// </summary>
    public class ValidationItem
    {
        public DeviceTypeIdentifier DeviceType { get; set; }

        public XmlDocument XmlToValidate { get; set; }

        public Guid Guid { get; set; }
    }
}
