// Stand-in for a device on the network (the sample device MH200N) that answers the UPnP search:
// it answers an SSDP M-SEARCH for its search target, sent to the address and port it listens on (a multicast
// address, such as SSDP's 239.255.255.250, is joined as a group on the port of any address, shared with other
// listeners), with LOCATION = its device description, served over HTTP; the description gives modelName,
// friendlyName and macAddress, which CalraVia.GUI.UPNPSearcher.UPNPSearcherManager reads.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml;

namespace UpnpDevice
{
    /// <summary>
    /// Answers SSDP M-SEARCH requests whose ST line is its search target or ssdp:all with a unicast
    /// reply. The reply's LOCATION points at its own small HTTP server, which serves the device
    /// description. Unlike a UPnP device, it sends no NOTIFY announcements and ignores the MX
    /// delay.
    /// </summary>
    public sealed class UpnpDevice : IDisposable
    {
        #region Private Members
        private readonly UdpClient _ssdp;
        private readonly TcpListener _http;
        private readonly string _searchTarget;
        private readonly string _description;
        private readonly Thread _ssdpThread;
        private readonly Thread _httpThread;
        private volatile bool _stopping;
        #endregion

        /// <summary>
        /// Listen for the search on address:port (port 0: any free port, see SsdpPort).
        /// </summary>
        public UpnpDevice(string address, int port, string searchTarget, string modelName, string friendlyName, string macAddress)
        {
            IPAddress ip = IPAddress.Parse(address);
            bool multicast = (ip.GetAddressBytes()[0] & 0xF0) == 0xE0;
            _searchTarget = searchTarget;
            _ssdp = new UdpClient();
            _ssdp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
            _ssdp.Client.Bind(new IPEndPoint(multicast ? IPAddress.Any : ip, port));
            if (multicast)
                _ssdp.JoinMulticastGroup(ip);
            _http = new TcpListener(multicast ? IPAddress.Loopback : ip, 0);
            _http.Start();
            _description =
                "<?xml version=\"1.0\"?>\r\n" +
                "<root xmlns=\"urn:schemas-upnp-org:device-1-0\"><specVersion><major>1</major><minor>0</minor></specVersion>" +
                "<device><deviceType>" + searchTarget + "</deviceType><friendlyName>" + friendlyName + "</friendlyName>" +
                "<modelName>" + modelName + "</modelName><macAddress>" + macAddress + "</macAddress>" +
                "<UDN>uuid:" + Guid.NewGuid() + "</UDN></device></root>";
            _ssdpThread = new Thread(AnswerSearches) { IsBackground = true };
            _httpThread = new Thread(ServeDescription) { IsBackground = true };
            _ssdpThread.Start();
            _httpThread.Start();
        }

        public int SsdpPort
        {
            get { return ((IPEndPoint)_ssdp.Client.LocalEndPoint).Port; }
        }

        private string Location
        {
            get
            {
                IPEndPoint http = (IPEndPoint)_http.LocalEndpoint;
                return string.Format("http://{0}:{1}/description.xml", http.Address, http.Port);
            }
        }

        private void AnswerSearches()
        {
            while (!_stopping)
            {
                try
                {
                    IPEndPoint remote = null;
                    string request = Encoding.ASCII.GetString(_ssdp.Receive(ref remote));
                    if (!request.StartsWith("M-SEARCH", StringComparison.Ordinal)
                        || (request.IndexOf("ST: " + _searchTarget + "\r\n", StringComparison.Ordinal) < 0
                            && request.IndexOf("ST: ssdp:all\r\n", StringComparison.Ordinal) < 0))
                        continue;

                    byte[] answer = Encoding.ASCII.GetBytes(
                        "HTTP/1.1 200 OK\r\nCACHE-CONTROL: max-age=1800\r\nEXT:\r\n" +
                        "LOCATION: " + Location + "\r\nSERVER: UpnpDevice/1.0 UPnP/1.0\r\n" +
                        "ST: " + _searchTarget + "\r\nUSN: uuid:" + Guid.NewGuid() + "::" + _searchTarget + "\r\n\r\n");
                    _ssdp.Send(answer, answer.Length, remote);
                }
                catch (Exception)
                {
                    if (_stopping)
                        return;
                }
            }
        }

        private void ServeDescription()
        {
            while (!_stopping)
            {
                try
                {
                    using (TcpClient client = _http.AcceptTcpClient())
                    using (NetworkStream stream = client.GetStream())
                    {
                        StreamReader reader = new StreamReader(stream, Encoding.ASCII);
                        string line;
                        // The request line and headers are read up to the blank line and ignored,
                        // so any path gets the description.
                        while (!string.IsNullOrEmpty(line = reader.ReadLine()))
                        {
                        }
                        byte[] body = Encoding.UTF8.GetBytes(_description);
                        byte[] head = Encoding.ASCII.GetBytes(
                            "HTTP/1.1 200 OK\r\nContent-Type: text/xml; charset=\"utf-8\"\r\nContent-Length: " + body.Length + "\r\nConnection: close\r\n\r\n");
                        stream.Write(head, 0, head.Length);
                        stream.Write(body, 0, body.Length);
                    }
                }
                catch (Exception)
                {
                    if (_stopping)
                        return;
                }
            }
        }

        public void Dispose()
        {
            _stopping = true;
            _ssdp.Close();
            _http.Stop();
        }

        /// <summary>
        /// UpnpDevice.exe (plantManager.xml | address port searchTarget) modelName friendlyName macAddress: answers until
        /// Enter; the plant manager XML gives the address, port and search target of its searcher element.
        /// </summary>
        public static void Main(string[] args)
        {
            if (File.Exists(args[0]))
            {
                XmlDocument plantManager = new XmlDocument();
                plantManager.Load(args[0]);
                XmlElement searcher = (XmlElement)plantManager.SelectSingleNode("plantManager/searcher");
                args = new[] { searcher.GetAttribute("address"), searcher.GetAttribute("port"), searcher.GetAttribute("searchTarget") }.Concat(args.Skip(1)).ToArray();
            }
            using (UpnpDevice device = new UpnpDevice(args[0], int.Parse(args[1]), args[2], args[3], args[4], args[5]))
            {
                Console.WriteLine("Answering the UPnP search on {0}:{1}; Enter stops.", args[0], device.SsdpPort);
                Console.ReadLine();
            }
        }
    }
}
