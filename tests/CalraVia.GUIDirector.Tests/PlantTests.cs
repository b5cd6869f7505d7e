/*
 * Runs the plant jobs through the director's handlers, reaching private fields such as the data
 * flow, the plant manager and the plant file manager through the fixture or reflection. Devices
 * are identified by Guid, while several share Id "1". Tests check what lands in the data flow, the
 * plant manager, the saved archive and files chosen through answered file dialogs. Dispose
 * restores a current device with a new project when a test leaves none, then deletes the
 * per-instance folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core.Utils;
using CalraVia.GUI.PlantManager;
using CalraVia.GUI.PlantManager.Model;
using CalraVia.GUIDirector.DataFlow;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// The plant jobs through the director: new plant, devices added, plant saved with its devices, a device configured;
    /// plant opened; select all, then export, import and removal of the selected devices.
    /// </summary>
    [Collection("Director")]
    public class PlantTests : IDisposable
    {
        private readonly DirectorFixture _fixture;
        /// <summary>
        /// xUnit makes a new instance per test, so each test gets its own folder.
        /// </summary>
        private readonly string _work = Path.Combine(Path.GetTempPath(), "plant-" + Guid.NewGuid().ToString("N"));

        public PlantTests(DirectorFixture fixture)
        {
            _fixture = fixture;
            Directory.CreateDirectory(_work);
        }

        public void Dispose()
        {
            // the other tests work on a project of the first device, as the start makes one
            PlantDataFlowHelper dataFlow = _fixture.Get<PlantDataFlowHelper>("_dataFlow");
            // The removal test leaves no current device, and the other tests need one.
            if (dataFlow.CurrentDeviceDataFlowHelper == null)
            {
                Guid guid = Guid.NewGuid();
                // A new Guid with Id "1" is made current, and then NewProjectRequested gives it a
                // project.
                dataFlow.CreateDeviceDataFlowHelper(guid, "1");
                dataFlow.SetCurrentGuid(guid);
                _fixture.Ui(() => _fixture.Director.guiMaster_NewProjectRequested(this, null));
            }
            BTUtil.SafeDeleteDirectory(_work);
        }

        [Fact]
        public void NewPlantWithTwoDevices_IsSavedWithTheirProjects()
        {
            string file = Path.Combine(_work, "house.plant");
            PlantDataFlowHelper dataFlow = _fixture.Get<PlantDataFlowHelper>("_dataFlow");
            // Both devices share Id "1", so only their Guids tell them apart in the checks below.
            Device hall = new Device { Guid = Guid.NewGuid(), Id = "1", DeviceType = "MH200N", ProjectName = "Hall" };
            Device garden = new Device { Guid = Guid.NewGuid(), Id = "1", DeviceType = "MH200N", ProjectName = "Garden" };

            // The field is private, and setting the plant's file name directly avoids the save
            // dialog.
            PlantFileManager plantFile = (PlantFileManager)typeof(PlantDataFlowHelper).GetField("_plantFileManager", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(dataFlow);

            _fixture.Ui(() =>
            {
                _fixture.Director.guiMaster_NewPlantRequested(this, null);
                _fixture.Director.guiMaster_AddDeviceRequested(this, hall);
                _fixture.Director.guiMaster_AddDeviceRequested(this, garden);
                // Set by Guid on the data flow, and it is read back later once garden is
                // configured.
                dataFlow.SetProjectName(garden.Guid, "Garden project");

                // a plant never saved asks for its file (DialogsManager.SavePlant); the name it gives:
                plantFile.SetFileName(file);
                // With a file name and a saved status, the save below writes straight to that
                // file. Here the argument false means no file is chosen, while the save-as calls
                // elsewhere pass true together with an answered file dialog.
                plantFile.SetSavedPlantStatus();

                _fixture.Director.guiMaster_SavePlantRequested(this, false);
            });

            // The devices stay in the order they were added.
            Assert.Equal(new[] { hall.Guid, garden.Guid }, dataFlow.GetDevices().Select(d => d.Guid).ToArray());
            string content = Path.Combine(_work, "content");
            BTUtil.UnzipAll(file, "PLANT_ARCHIVE_PASSWORD", content);
            XmlDocument plant = new XmlDocument();
            plant.Load(Path.Combine(content, "plant.xml"));
            // The plant XML holds one device node per device.
            Assert.Equal(2, plant.SelectNodes("plant/device").Count);
            // Each device's project is stored in a folder named by its Guid.
            Assert.True(File.Exists(Path.Combine(content, hall.Guid.ToString(), "project.xtz")));
            Assert.True(File.Exists(Path.Combine(content, garden.Guid.ToString(), "project.xtz")));

            // configuring a device makes its project the current one
            _fixture.Ui(() => _fixture.Director.guiMaster_ConfigureDeviceRequested(this, garden));
            Assert.Equal(garden.Guid, _fixture.Director.CurrentDevice.GetGuid());
            Assert.Equal("Garden project", _fixture.Director.CurrentDevice.GetProjectXml().SelectSingleNode("configuratore/setup/projectName").InnerText);

            // a plant file that cannot be written (its folder is gone) leaves the changes unsaved
            _fixture.Ui(() =>
            {
                // The gone folder is never created, so writing the plant there fails.
                plantFile.SetFileName(Path.Combine(_work, "gone", "house.plant"));
                // Marked modified first, so the check shows the failed save left it that way.
                plantFile.SetModifiedPlantStatus();
                _fixture.Director.guiMaster_SavePlantRequested(this, false);
            });
            Assert.True(plantFile.IsModified());
        }

        [Fact]
        public void AddDeviceMenu_AddsANewDeviceOfTheSelectorsType()
        {
            PlantDataFlowHelper dataFlow = _fixture.Get<PlantDataFlowHelper>("_dataFlow");
            // The fixture reads the director's private fields by name.
            PlantManagerManager plantManager = _fixture.Get<PlantManagerManager>("_plantManager");

            _fixture.Ui(() =>
            {
                _fixture.Director.guiMaster_NewPlantRequested(this, null);
                // the GUIMaster's menu raises AddDeviceRequested with no device
                _fixture.Director.guiMaster_AddDeviceRequested(this, null);
            });

            // Single proves a menu call without a device adds exactly one device.
            Device added = Assert.Single(plantManager.Devices);
            Assert.Equal("1", added.Id);
            Assert.Equal(new[] { added.Guid }, dataFlow.GetDevices().Select(d => d.Guid).ToArray());
            // A device added from the menu gets a project named after its type.
            Assert.Equal("MH200N", ProjectName(dataFlow, added.Guid));
        }

        /// <summary>
        /// A new Guid on each call, Id "1", type MH200N, and no project name.
        /// </summary>
        private static Device NewDevice()
        {
            return new Device { Guid = Guid.NewGuid(), Id = "1", DeviceType = "MH200N" };
        }

        /// <summary>
        /// Reads the project name from the project XML of the device with this Guid.
        /// </summary>
        private static string ProjectName(PlantDataFlowHelper dataFlow, Guid guid)
        {
            return dataFlow.GetDeviceDataFlowHelper(guid).GetProjectXml().SelectSingleNode("configuratore/setup/projectName").InnerText;
        }

        [Fact]
        public void OpenPlant_BringsBackItsDevicesToThePlantManager()
        {
            // A save-as target that is not in any other test, and is read back by the open below.
            string file = Path.Combine(_work, "saved.plz");
            PlantDataFlowHelper dataFlow = _fixture.Get<PlantDataFlowHelper>("_dataFlow");
            PlantManagerManager plantManager = _fixture.Get<PlantManagerManager>("_plantManager");
            Device hall = NewDevice();
            // its service pack is not on this machine
            hall.ServicePack = Path.Combine(_work, "gone.zip");
            List<string> missing = null;

            _fixture.Ui(() =>
            {
                _fixture.Director.guiMaster_NewPlantRequested(this, null);
                _fixture.Director.guiMaster_AddDeviceRequested(this, hall);
                // The file dialog answer is set up before the save-as call that shows it.
                _fixture.AnswerFileDialogs(file);
                _fixture.Director.guiMaster_SavePlantRequested(this, true);
                // A new plant empties the manager, so the open below has to bring the device back.
                _fixture.Director.guiMaster_NewPlantRequested(this, null);
            });
            Assert.Empty(plantManager.Devices);

            _fixture.Ui(() =>
            {
                // Both the file to open and the OK for the missing-pack message are set up before
                // the open.
                _fixture.AnswerFileDialogs(file);
                missing = _fixture.AnswerNextMessage(DialogResult.OK);
                _fixture.Director.guiMaster_OpenPlantRequested(this, null);
            });

            Assert.Contains(missing, t => t.Contains("The service pack of the MH200N devices is not on this computer"));
            Assert.Equal(new[] { hall.Guid }, dataFlow.GetDevices().Select(d => d.Guid).ToArray());
            // The data flow and the plant manager both get the same device back.
            Assert.Equal(new[] { hall.Guid }, plantManager.Devices.Select(d => d.Guid).ToArray());

            // its export asks about the device's project, which has no file of its own
            List<string> question = null;
            _fixture.Ui(() =>
            {
                plantManager.SelectAll(true);
                // The export's question about unsaved changes is answered No.
                question = _fixture.AnswerNextMessage(DialogResult.No);
                _fixture.Director.guiMaster_ExportDeviceRequested(this, new List<bool> { true, false });
            });
            // New project is the English text of projectNotSaved, the name of a project with no
            // file.
            Assert.Contains(question, t => t.Contains("save the changes to New project?"));
        }

        [Fact]
        public void AfterNewPlant_AnEditOpenProjectAndSaveAsWorkOnAProject()
        {
            string opened = Path.Combine(_work, "opened.xtz");
            string saved = Path.Combine(_work, "saved.xtz");
            XmlDocument edited = null;
            _fixture.Ui(() =>
            {
                _fixture.Director.guiMaster_NewProjectRequested(this, null);
                _fixture.Director.CurrentDevice.SetProjectName("Opened");
                _fixture.AnswerFileDialogs(opened);
                _fixture.Director.guiMaster_SaveProjectRequested(this, true);
                // A clone, so the edit does not touch the live project before it goes through the
                // handler.
                edited = (XmlDocument)_fixture.Director.CurrentDevice.GetProjectXml().Clone();
                edited.SelectSingleNode("configuratore/setup/projectName").InnerText = "Edited";

                // the panel still shows a project: an edit typed in it
                _fixture.Director.guiMaster_NewPlantRequested(this, null);
                // Calls the director's private handler as the SDC manager would, passing the SDC
                // manager, 1 and the edited document.
                _fixture.Call("sdc_ProjectModified", _fixture.Get<CalraVia.SDC.SDCManager>("_sdc"), 1, edited);
            });
            Assert.Equal("Edited", _fixture.Director.CurrentDevice.GetProjectXml().SelectSingleNode("configuratore/setup/projectName").InnerText);
            // The edit went through after NewPlant and marks the project modified.
            Assert.True(_fixture.Director.CurrentDevice.IsModified());

            _fixture.Ui(() =>
            {
                _fixture.Director.guiMaster_NewPlantRequested(this, null);
                // The path is given directly, so no file dialog is needed.
                _fixture.Director.guiMaster_OpenProjectRequested(this, opened);
            });
            // The project saved earlier comes back, not the edited one.
            Assert.Equal("Opened", _fixture.Director.CurrentDevice.GetProjectXml().SelectSingleNode("configuratore/setup/projectName").InnerText);

            _fixture.Ui(() =>
            {
                _fixture.Director.guiMaster_NewPlantRequested(this, null);
                _fixture.AnswerFileDialogs(saved);
                _fixture.Director.guiMaster_SaveProjectRequested(this, true);
            });
            // Save as still writes a file after NewPlant.
            Assert.True(File.Exists(saved));
        }

        [Fact]
        public void SelectAll_ThenExportImportAndRemoveTheSelectedDevices()
        {
            // One export file per selected device.
            string[] files = { Path.Combine(_work, "hall.xtz"), Path.Combine(_work, "garden.xtz") };
            PlantDataFlowHelper dataFlow = _fixture.Get<PlantDataFlowHelper>("_dataFlow");
            PlantManagerManager plantManager = _fixture.Get<PlantManagerManager>("_plantManager");
            Device hall = NewDevice();
            Device garden = NewDevice();

            _fixture.Ui(() =>
            {
                _fixture.Director.guiMaster_NewPlantRequested(this, null);
                _fixture.Director.guiMaster_AddDeviceRequested(this, hall);
                _fixture.Director.guiMaster_AddDeviceRequested(this, garden);
                dataFlow.SetProjectName(hall.Guid, "Hall");
                dataFlow.SetProjectName(garden.Guid, "Garden");
                // the GUIMaster's select all
                plantManager.SelectAll(true);
                // The two paths answer the two file dialogs in order, one per device.
                _fixture.AnswerFileDialogs(files);
                _fixture.Director.guiMaster_ExportDeviceRequested(this, new List<bool> { false, false });
            });
            // Export keeps both devices selected, which the import and removal below rely on.
            Assert.Equal(2, plantManager.SelectedDevices.Count);
            Assert.All(files, f => Assert.True(File.Exists(f)));

            // imported the other way round
            _fixture.Ui(() =>
            {
                // The answers are reversed, so hall reads garden's file and garden reads hall's.
                _fixture.AnswerFileDialogs(files[1], files[0]);
                _fixture.Director.guiMaster_ImportDeviceRequested(this, null);
            });
            Assert.Equal("Garden", ProjectName(dataFlow, hall.Guid));
            // The swapped names show each import goes to devices in selection order.
            Assert.Equal("Hall", ProjectName(dataFlow, garden.Guid));

            // the configured one among them
            _fixture.Ui(() =>
            {
                _fixture.Director.guiMaster_ConfigureDeviceRequested(this, hall);
                // Removal with a null device removes the selection, which also holds the
                // configured device.
                _fixture.Director.guiMaster_RemoveDeviceRequested(this, null);
            });
            Assert.Empty(dataFlow.GetDevices());
            Assert.Empty(plantManager.Devices);

            // no device is current: Save as writes a new project
            string saved = Path.Combine(_work, "after.xtz");
            // With the plant empty and no device current, Save as still makes and writes a
            // project.
            _fixture.Ui(() =>
            {
                _fixture.AnswerFileDialogs(saved);
                _fixture.Director.guiMaster_SaveProjectRequested(this, true);
            });
            Assert.True(File.Exists(saved));
        }
    }
}
