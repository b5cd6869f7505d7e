using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Xml;
using calravia.GUIMaster.Common;
using CalraVia.GUI.PlantManager;
using CalraVia.GUI.PlantManager.Model;
using CalraVia.GUI.UPNPSearcher.GUI;

namespace CalraVia.GUI.UPNPSearcher
{
    /// <summary>
    /// The network searcher: finds by UPnP (SSDP M-SEARCH, then the device description at LOCATION)
    /// the devices of the plant manager's device types that answer on the network; the user drags them
    /// on the plant manager. The address, port, search target and time of the search are the
    /// searcher settings of the plant manager XML. Its panel (UPNPSearcherUserControlGUI, WPF) is made on first use.
    /// </summary>
    public class UPNPSearcherManager
    {
        #region Private Members
        private readonly List<Device> _deviceTypes;
        private List<Device> _devices = new List<Device>();
        // object, not the WPF type: Mono (no WPF) loads the class only when its fields' types load
        private object _upnpSearcherUserControlGUI;
        #endregion

        /// <summary>
        /// Create the searcher with the settings and device types of the plant manager XML.
        /// </summary>
        /// <param name="plantManagerXmlFileName">Plant manager XML (appParams plantManager/confFile)</param>
        public UPNPSearcherManager(string plantManagerXmlFileName)
        {
            _deviceTypes = PlantManagerConf.ReadDeviceTypes(plantManagerXmlFileName);
            XmlElement searcher = PlantManagerConf.ReadSearcher(plantManagerXmlFileName);
            if (searcher != null)
            {
                SearchAddress = searcher.GetAttribute("address");
                SearchPort = int.Parse(searcher.GetAttribute("port"), CultureInfo.InvariantCulture);
                SearchTarget = searcher.GetAttribute("searchTarget");
                SearchTimeout = int.Parse(searcher.GetAttribute("timeout"), CultureInfo.InvariantCulture);
            }
        }

        #region Properties
        /// <summary>
        /// The searcher panel (WPF).
        /// </summary>
        public UPNPSearcherUserControl UPNPSearcherUserControlGUI
        {
            get
            {
                if (_upnpSearcherUserControlGUI == null)
                    _upnpSearcherUserControlGUI = new UPNPSearcherUserControl(this);
                return (UPNPSearcherUserControl)_upnpSearcherUserControlGUI;
            }
        }

        /// <summary>
        /// Address the search is sent to (the SSDP multicast address on a network).
        /// </summary>
        public string SearchAddress { get; set; }

        /// <summary>
        /// Port the search is sent to.
        /// </summary>
        public int SearchPort { get; set; }

        /// <summary>
        /// SSDP search target (ST) of the devices.
        /// </summary>
        public string SearchTarget { get; set; }

        /// <summary>
        /// How long the answers are waited for, in ms.
        /// </summary>
        public int SearchTimeout { get; set; }

        /// <summary>
        /// The devices found by the last search.
        /// </summary>
        public List<Device> Devices
        {
            get { return _devices; }
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Search the devices (waits SearchTimeout for the answers).
        /// </summary>
        /// <returns>The devices found</returns>
        public List<Device> Search()
        {
            List<Device> found = new List<Device>();
            using (UdpClient udp = new UdpClient(new IPEndPoint(IPAddress.Any, 0)))
            {
                byte[] request = Encoding.ASCII.GetBytes(string.Format(
                    "M-SEARCH * HTTP/1.1\r\nHOST: {0}:{1}\r\nMAN: \"ssdp:discover\"\r\nMX: 1\r\nST: {2}\r\n\r\n",
                    SearchAddress, SearchPort, SearchTarget));
                udp.Send(request, request.Length, new IPEndPoint(IPAddress.Parse(SearchAddress), SearchPort));

                DateTime deadline = DateTime.Now.AddMilliseconds(SearchTimeout);
                while (true)
                {
                    int left = (int)(deadline - DateTime.Now).TotalMilliseconds;
                    if (left <= 0)
                        break;

                    udp.Client.ReceiveTimeout = left;
                    IPEndPoint remote = null;
                    byte[] answer;
                    try
                    {
                        answer = udp.Receive(ref remote);
                    }
                    catch (SocketException)
                    {
                        break;
                    }

                    Device device = ReadAnswer(Encoding.ASCII.GetString(answer), remote);
                    if (device != null && !found.Exists(d => d.MacAddress == device.MacAddress))
                        found.Add(device);
                }
            }
            _devices = found;
            return found;
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// The device of an SSDP answer, null when the answer is not from a device of a known type.
        /// </summary>
        private Device ReadAnswer(string answer, IPEndPoint remote)
        {
            Dictionary<string, string> headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            string[] lines = answer.Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
            if (lines.Length == 0 || !lines[0].StartsWith("HTTP/1.1 200", StringComparison.Ordinal))
                return null;
            for (int i = 1; i < lines.Length; i++)
            {
                int colon = lines[i].IndexOf(':');
                if (colon > 0)
                    headers[lines[i].Substring(0, colon).Trim()] = lines[i].Substring(colon + 1).Trim();
            }

            string st, location;
            if (!headers.TryGetValue("ST", out st) || st != SearchTarget || !headers.TryGetValue("LOCATION", out location))
                return null;

            XmlDocument description = new XmlDocument();
            using (WebClient client = new WebClient())
            {
                client.Proxy = null;
                description.LoadXml(client.DownloadString(location));
            }

            string modelName = GetDescriptionValue(description, "modelName");
            Device deviceType = _deviceTypes.Find(t => t.Id == modelName);
            if (deviceType == null)
                return null;

            return new Device
            {
                Guid = Guid.NewGuid(),
                Id = deviceType.Id,
                DeviceType = deviceType.DeviceType,
                ProjectName = GetDescriptionValue(description, "friendlyName"),
                MacAddress = GetDescriptionValue(description, "macAddress"),
                IPAddress = remote.Address.ToString(),
                DragAndDropSender = DragAndDropSender.Searcher
            };
        }

        private static string GetDescriptionValue(XmlDocument description, string name)
        {
            XmlNode node = description.SelectSingleNode("/*[local-name()='root']/*[local-name()='device']/*[local-name()='" + name + "']");
            return node != null ? node.InnerText : null;
        }
        #endregion
    }
}
