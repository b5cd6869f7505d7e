using System;
using System.IO;
using System.Xml;
using calravia.GUIMaster.Common;
using CalraVia.GUI.DeviceSelector;
using CalraVia.GUI.PlantManager;
using CalraVia.GUI.PlantManager.GUI;
using CalraVia.GUI.PlantManager.Model;
using CalraVia.GUI.UPNPSearcher;
using Xunit;

namespace CalraVia.GUI.PlantManager.Tests
{
    public class PlantManagerTests
    {
        private const string SearchTarget = "urn:schemas-upnp-org:device:MH200N:1";

        /// <summary>
        /// The shipped plant manager XML, with the search sent to the device stand-in on the loopback.
        /// </summary>
        private static string PlantManagerXml(int port)
        {
            XmlDocument xml = new XmlDocument();
            xml.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "plantManager.xml"));
            XmlElement searcher = (XmlElement)xml.SelectSingleNode("plantManager/searcher");
            searcher.SetAttribute("address", "127.0.0.1");
            searcher.SetAttribute("port", port.ToString());
            searcher.SetAttribute("timeout", "1000");
            string file = Path.Combine(Path.GetTempPath(), "plantManager-" + port + ".xml");
            xml.Save(file);
            return file;
        }

        [Fact]
        public void SearcherFindsDeviceSelectorOffersTypesAndPlantSelectsAll()
        {
            using (UpnpDevice.UpnpDevice standIn = new UpnpDevice.UpnpDevice("127.0.0.1", 0, SearchTarget, "MH200N", "Home", "00:03:50:11:22:33"))
            {
                string conf = PlantManagerXml(standIn.SsdpPort);

                UPNPSearcherManager searcher = new UPNPSearcherManager(conf);
                Device found = Assert.Single(searcher.Search());
                Assert.Equal("127.0.0.1", found.IPAddress);
                Assert.Equal("00:03:50:11:22:33", found.MacAddress);
                Assert.Equal("MH200N", found.Id);
                Assert.Equal(DragAndDropSender.Searcher, found.DragAndDropSender);

                DeviceSelectorManager selector = new DeviceSelectorManager(conf);
                Device type = Assert.Single(selector.DeviceTypes);
                Assert.Equal("MH200N", type.Id);

                PlantManagerManager plant = new PlantManagerManager();
                DeviceSelectionMode mode = DeviceSelectionMode.None;
                plant.DeviceSelectionChanged += m => mode = m;
                Assert.True(plant.AddDevice(found));
                Assert.True(plant.AddDevice(selector.NewDevice(type)));
                plant.SelectAll(true);
                Assert.Equal(2, plant.SelectedDevices.Count);
                Assert.Equal(DeviceSelectionMode.Multiple, mode);

                // a device already in the plant is not shown twice
                Assert.False(plant.AddDevice(found));
                Assert.Equal(2, plant.Devices.Count);
            }
        }
    }
}
