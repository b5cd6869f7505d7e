using System.Collections.Generic;
using System.Xml;
using CalraVia.GUI.PlantManager.Model;

namespace CalraVia.GUI.PlantManager
{
    /// <summary>
    /// Reads the plant manager XML (appParams plantManager/confFile):
    /// <code>
    /// &lt;plantManager&gt;
    ///     &lt;deviceTypes&gt;&lt;deviceType id="(appParams device id)" name="(device type shown)"/&gt;...&lt;/deviceTypes&gt;
    ///     &lt;searcher address="(address the UPnP search goes to)" port="..." searchTarget="(SSDP ST)" timeout="(ms)"/&gt;
    /// &lt;/plantManager&gt;
    /// </code>
    /// </summary>
    public static class PlantManagerConf
    {
        /// <summary>
        /// The device types of the plant manager XML, as devices (no Guid) that the selector offers.
        /// </summary>
        public static List<Device> ReadDeviceTypes(string plantManagerXmlFileName)
        {
            List<Device> deviceTypes = new List<Device>();
            foreach (XmlElement element in Load(plantManagerXmlFileName).SelectNodes("plantManager/deviceTypes/deviceType"))
            {
                deviceTypes.Add(new Device
                {
                    Id = element.GetAttribute("id"),
                    DeviceType = element.GetAttribute("name"),
                    ProjectName = element.GetAttribute("name")
                });
            }
            return deviceTypes;
        }

        /// <summary>
        /// The searcher settings element, null when the XML has none.
        /// </summary>
        public static XmlElement ReadSearcher(string plantManagerXmlFileName)
        {
            return Load(plantManagerXmlFileName).SelectSingleNode("plantManager/searcher") as XmlElement;
        }

        private static XmlDocument Load(string plantManagerXmlFileName)
        {
            XmlDocument document = new XmlDocument();
            document.Load(plantManagerXmlFileName);
            return document;
        }
    }
}
