using System.Collections;
using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>
    /// A component that edits the project XML
    /// </summary>
    public interface IManageProject
    {
        void SetProjectXml(XmlDocument projectXml, SetProjectXmlAction action);

        /// <summary>
        /// The errors the component found itself
        /// </summary>
        ProjectValidity GetCustomErrors();

        /// <summary>
        /// Leaf (XPath) to list of descriptions
        /// </summary>
        Hashtable GetLeafDescription();

        bool DoesManageValidityItem(ValidityItem item, out object involvedObject);
    }
}
