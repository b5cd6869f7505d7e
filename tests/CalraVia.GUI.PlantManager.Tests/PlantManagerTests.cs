/*
 * Runs the plant setup chain end to end. A UPnP searcher configured from plantManager.xml finds a
 * device announced by a local UpnpDevice. The device selector built from the same file offers one
 * device type. The plant manager accepts the found device and a new device of that type, selects
 * both, and refuses the found device a second time.
 */
using System;
using System.IO;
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
        [Fact]
        public void SearcherFindsDeviceSelectorOffersTypesAndPlantSelectsAll()
        {
            // the shipped plant manager XML: the search goes to the SSDP multicast group, where the stand-in listens
            string conf = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "plantManager.xml");
            // The local device is created with the searcher's own address, port and target, so
            // both sides agree.
            UPNPSearcherManager searcher = new UPNPSearcherManager(conf);
            using (new UpnpDevice.UpnpDevice(searcher.SearchAddress, searcher.SearchPort, searcher.SearchTarget, "1", "Home", "00:03:50:11:22:33"))
            {
                // The predicate lets other answering devices through; exactly one must have this
                // MAC.
                Device found = Assert.Single(searcher.Search(), d => d.MacAddress == "00:03:50:11:22:33");
                Assert.Equal("1", found.Id);
                Assert.Equal(DragAndDropSender.Searcher, found.DragAndDropSender);

                DeviceSelectorManager selector = new DeviceSelectorManager(conf);
                Device type = Assert.Single(selector.DeviceTypes);
                Assert.Equal("1", type.Id);

                PlantManagerManager plant = new PlantManagerManager();
                DeviceSelectionMode mode = DeviceSelectionMode.None;
                // Records the last mode the plant manager raises.
                plant.DeviceSelectionChanged += m => mode = m;
                Assert.True(plant.AddDevice(found));
                Assert.True(plant.AddDevice(selector.NewDevice(type)));
                // With two devices selected, the last mode raised must be Multiple.
                plant.SelectAll(true);
                Assert.Equal(2, plant.SelectedDevices.Count);
                Assert.Equal(DeviceSelectionMode.Multiple, mode);

                // a device already in the plant is not shown twice
                Assert.False(plant.AddDevice(found));
                // The refused add leaves the count at 2.
                Assert.Equal(2, plant.Devices.Count);
            }
        }
    }
}
