/*
 * Drives the director's new, save and open project handlers and checks the project XML and saved
 * state of the device the director holds afterwards. Each test instance gets its own temporary
 * folder, created in the constructor and removed in Dispose. The Device property reads the current
 * device afresh each time, so a handler that replaces the device is seen by the next assert.
 */
using System;
using System.IO;
using System.Xml;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.DataFlow;
using CalraVia.GUIMasterCommon;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// The project jobs (new, open, save) through the director's handlers of the GUIMaster events.
    /// </summary>
    [Collection("Director")]
    public class ProjectTests : IDisposable
    {
        private readonly DirectorFixture _fixture;
        /// <summary>
        /// A new GUID per instance keeps each folder apart from every other test's, since xUnit
        /// builds a new instance for every test.
        /// </summary>
        private readonly string _work = Path.Combine(Path.GetTempPath(), "director-" + Guid.NewGuid().ToString("N"));

        public ProjectTests(DirectorFixture fixture)
        {
            _fixture = fixture;
            Directory.CreateDirectory(_work);
        }

        public void Dispose()
        {
            BTUtil.SafeDeleteDirectory(_work);
        }

        private DeviceDataFlowHelper Device
        {
            // Read on every use rather than cached, so asserts after a new or open request see
            // whichever device the director holds at that moment.
            get { return _fixture.Director.CurrentDevice; }
        }

        private static string ProjectName(XmlDocument project)
        {
            return project.SelectSingleNode("configuratore/setup/projectName").InnerText;
        }

        [Fact]
        public void Start_UnderMonoStopsAtTheWpfValidityPanel()
        {
            // Start-up is expected to have failed with an error naming PresentationFramework, yet
            // the current device and the attributes of device "1" must still be set up.
            Assert.NotNull(_fixture.InitError);
            Assert.Contains("PresentationFramework", _fixture.InitError.Message);
            Assert.NotNull(Device);
            Assert.Equal(1, AppAttributes.GetDeviceAttribute("1").DeviceType.DeviceTypeId);
        }

        [Fact]
        public void NewProject_OpensTheDefaultProjectNotSaved()
        {
            _fixture.Ui(() => _fixture.Director.guiMaster_NewProjectRequested(this, null));

            // The default project is named "MH200N project", its first actuator is "Kitchen
            // light", and it starts out not saved.
            Assert.Equal("MH200N project", ProjectName(Device.GetProjectXml()));
            Assert.Equal("Kitchen light", Device.GetProjectXml().SelectSingleNode("configuratore/dynamic_leaves/actuators/item/description").InnerText);
            Assert.False(Device.IsSaved());
        }

        [Fact]
        public void SaveAndOpenProject_WritesTheFileAndReadsItBack()
        {
            string file = Path.Combine(_work, "first.prj");
            _fixture.Ui(() =>
            {
                _fixture.Director.guiMaster_NewProjectRequested(this, null);
                Device.SetProjectName("First");
                // a project never saved asks for its file (SaveFileDialog); the name it gives:
                Device.SetFileName(file);
                // Marking the project saved after giving it a file name makes the save request
                // treat it as one that already has its file, so no file is asked for.
                Device.SetSavedProjectStatus();

                _fixture.Director.guiMaster_SaveProjectRequested(this, false);
            });

            Assert.True(File.Exists(file));
            Assert.True(Device.IsSaved());

            _fixture.Ui(() => _fixture.Director.guiMaster_NewProjectRequested(this, null));
            // The new project must really replace the saved one, else reading "First" after the
            // open would prove nothing.
            Assert.NotEqual("First", ProjectName(Device.GetProjectXml()));

            _fixture.Ui(() => _fixture.Director.guiMaster_OpenProjectRequested(this, file));

            Assert.Equal("First", ProjectName(Device.GetProjectXml()));
            Assert.True(Device.IsSaved());
            // the panel's items keep every column of the project
            Assert.Equal("0", Device.GetProjectXml().SelectSingleNode("configuratore/dynamic_leaves/actuators/item/type").InnerText);
            Assert.Equal("1", Device.GetProjectXml().SelectSingleNode("configuratore/dynamic_leaves/actuators/item/pul").InnerText);
        }
    }
}
