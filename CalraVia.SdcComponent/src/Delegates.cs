using System;
using System.Collections.Generic;
using System.Xml;

namespace CalraVia.SdcComponent
{
    /// <summary>
    /// An event of a component on the panel's event bus; the result of the subscribers goes back to the publisher
    /// </summary>
    public delegate object SDCEventHandler(string eventType, int idPublisher, Dictionary<string, object> parameters);

    /// <summary>
    /// A component changed the project XML
    /// </summary>
    public delegate void ProjectModifiedEventHandler(object sender, int componentId, XmlDocument projectXml);

    /// <summary>
    /// A component caught an error
    /// </summary>
    public delegate void SDCErrorCollectedEventHandler(object sender, Exception exception);
}
