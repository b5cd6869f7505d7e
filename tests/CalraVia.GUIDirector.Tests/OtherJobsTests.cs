/*
 * Covers four director jobs: the About message, the theme found at start applied to a control, a
 * device change there and back, and the initial menu. After the device change and after the
 * initial menu, the current project is a new one named MH200N project, which shows the renamed one
 * was dropped. The change-device test ends on the first device, BTESU, so the other tests in the
 * collection still start there.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Utilities;
using CalraVia.Protocol.ProtocolManager.Model;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// About, the default theme found at the start, change of device and the initial menu through the director.
    /// </summary>
    [Collection("Director")]
    public class OtherJobsTests
    {
        private readonly DirectorFixture _fixture;

        public OtherJobsTests(DirectorFixture fixture)
        {
            _fixture = fixture;
        }

        [Fact]
        public void About_ShowsNameVersionAndLink()
        {
            List<string> message = null;

            _fixture.Ui(() =>
            {
                message = _fixture.AnswerNextMessage(DialogResult.OK);
                _fixture.Director.guiMaster_AppInfoRequested(this, null);
            });

            // Both the name with its version and the link's host must appear in the same text.
            Assert.Contains(message, t => t.Contains("CalraVia_Configurator 1.0.0") && t.Contains("calravia.example"));
        }

        [Fact]
        public void Start_FindsTheDefaultThemeBesideTheProgram()
        {
            // The tag selects the theme's rule for this panel, and red is a start colour the theme
            // is expected to replace.
            Control panel = new Control { Tag = "nothingPanel", BackColor = Color.Red };

            GenericUtilities.ThemeParser.ApplyTheme(panel);

            // The colours are compared by ToArgb, because Color equality also compares names, and
            // a named colour never equals one made by FromArgb.
            Assert.Equal(Color.FromArgb(255, 255, 255).ToArgb(), panel.BackColor.ToArgb());
        }

        [Fact]
        public void ChangeDeviceAndInitialMenu_StartAgainFromANewProject()
        {
            // The reference is kept so NotSame can show the change made a new device info.
            MultiDeviceInfo before = AppHelper.Mdev;

            _fixture.Ui(() =>
            {
                // The rename proves below that the change does not keep the old project.
                _fixture.Director.CurrentDevice.SetProjectName("Old one");
                _fixture.Director.guiMaster_ChangeDeviceRequested(this, null);
            });

            // the second device of appParams (Modbus), then the first again
            Assert.NotSame(before, AppHelper.Mdev);
            Assert.Equal(ManagedProtocolProvider.MODBUS, AppHelper.Mdev.ManagedProtocolProvider);
            Assert.Equal("MH200N project", _fixture.Director.CurrentDevice.GetProjectXml().SelectSingleNode("configuratore/setup/projectName").InnerText);
            // A second change goes back to the first device of appParams.
            _fixture.Ui(() => _fixture.Director.guiMaster_ChangeDeviceRequested(this, null));
            Assert.Equal(ManagedProtocolProvider.BTESU, AppHelper.Mdev.ManagedProtocolProvider);

            _fixture.Ui(() =>
            {
                // The rename again shows that the initial menu replaces the project with a new
                // one.
                _fixture.Director.CurrentDevice.SetProjectName("Old one");
                _fixture.Director.guiMaster_InitialMenuMatricialRequested(this, null);
            });

            Assert.Equal("MH200N project", _fixture.Director.CurrentDevice.GetProjectXml().SelectSingleNode("configuratore/setup/projectName").InnerText);
        }
    }
}
