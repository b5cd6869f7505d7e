using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using CalraVia.Core.Utils;
using CalraVia.GUI.PlantManager.Model;
using CalraVia.GUIDirector.DataFlow;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// The plant jobs through the director: new plant, devices added, plant saved with its devices, a device configured.
    /// </summary>
    [Collection("Director")]
    public class PlantTests : IDisposable
    {
        private readonly DirectorFixture _fixture;
        private readonly string _work = Path.Combine(Path.GetTempPath(), "plant-" + Guid.NewGuid().ToString("N"));

        public PlantTests(DirectorFixture fixture)
        {
            _fixture = fixture;
            Directory.CreateDirectory(_work);
        }

        public void Dispose()
        {
            BTUtil.SafeDeleteDirectory(_work);
        }

        [Fact]
        public void NewPlantWithTwoDevices_IsSavedWithTheirProjects()
        {
            string file = Path.Combine(_work, "house.plant");
            PlantDataFlowHelper dataFlow = _fixture.Get<PlantDataFlowHelper>("_dataFlow");
            Device hall = new Device { Guid = Guid.NewGuid(), Id = "1", DeviceType = "MH200N", ProjectName = "Hall" };
            Device garden = new Device { Guid = Guid.NewGuid(), Id = "1", DeviceType = "MH200N", ProjectName = "Garden" };

            _fixture.Ui(() =>
            {
                _fixture.Director.guiMaster_NewPlantRequested(this, null);
                _fixture.Director.guiMaster_AddDeviceRequested(this, hall);
                _fixture.Director.guiMaster_AddDeviceRequested(this, garden);
                dataFlow.SetProjectName(garden.Guid, "Garden project");

                // a plant never saved asks for its file (DialogsManager.SavePlant); the name it gives:
                object plantFile = typeof(PlantDataFlowHelper).GetField("_plantFileManager", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(dataFlow);
                ((PlantFileManager)plantFile).SetFileName(file);
                ((PlantFileManager)plantFile).SetSavedPlantStatus();

                _fixture.Director.guiMaster_SavePlantRequested(this, false);
            });

            Assert.Equal(new[] { hall.Guid, garden.Guid }, dataFlow.GetDevices().Select(d => d.Guid).ToArray());
            string content = Path.Combine(_work, "content");
            BTUtil.UnzipAll(file, "PLANT_ARCHIVE_PASSWORD", content);
            XmlDocument plant = new XmlDocument();
            plant.Load(Path.Combine(content, "plant.xml"));
            Assert.Equal(2, plant.SelectNodes("plant/device").Count);
            Assert.True(File.Exists(Path.Combine(content, hall.Guid.ToString(), "project.xtz")));
            Assert.True(File.Exists(Path.Combine(content, garden.Guid.ToString(), "project.xtz")));

            // configuring a device makes its project the current one
            _fixture.Ui(() => _fixture.Director.guiMaster_ConfigureDeviceRequested(this, garden));
            Assert.Equal(garden.Guid, _fixture.Director.CurrentDevice.GetGuid());
            Assert.Equal("Garden project", _fixture.Director.CurrentDevice.GetProjectXml().SelectSingleNode("configuratore/setup/projectName").InnerText);
        }
    }
}
