using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using calravia.GUIMaster;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// Import of a BabelFish project (.mhz) through the director: the user picks the controller, its data go into the project.
    /// </summary>
    [Collection("Director")]
    public class ImportTests
    {
        private readonly DirectorFixture _fixture;

        public ImportTests(DirectorFixture fixture)
        {
            _fixture = fixture;
        }

        /// <summary>Ticks the first controller in the picker and presses OK, once the picker shows.</summary>
        private static void PickTheFirstController()
        {
            Timer timer = new Timer { Interval = 200 };
            timer.Tick += (sender, e) =>
            {
                SelectBabelFishObject picker = Application.OpenForms.OfType<SelectBabelFishObject>().FirstOrDefault();
                if (picker == null)
                    return;
                timer.Stop();
                IList objects = (IList)typeof(SelectBabelFishObject).GetField("_mh200s", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(picker);
                ((FormObject)objects[0]).Selected = true;
                ((Button)typeof(SelectBabelFishObject).GetField("uiButtonOK", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(picker)).PerformClick();
            };
            timer.Start();
        }

        /// <summary>
        /// What the GUIMaster's constructor sets before it builds its controller (theme, application attributes, string table):
        /// under Mono the GUIMaster cannot be made once the WPF validity panel failed to load, and the picker reads them.
        /// </summary>
        private static void GuiMasterAttributes()
        {
            Type utilities = typeof(SelectBabelFishObject).Assembly.GetType("calravia.GUIMaster.Utilities.GenericUtilities");
            utilities.GetProperty("ThemeParser", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, CalraVia.GUIDirector.Utilities.GenericUtilities.ThemeParser);
            utilities.GetMethod("GetAppAttributes", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { CalraVia.GUIDirector.Utilities.GenericUtilities.GetAppAttributes() });
            utilities.GetProperty("AppLanguage", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, "en");
            utilities.GetMethod("InitResourceManager", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null);
        }

        [Fact]
        public void ImportOfTheSampleMhz_WritesTheControllerIntoTheProject()
        {
            _fixture.Ui(() =>
            {
                GuiMasterAttributes();
                _fixture.Director.guiMaster_NewProjectRequested(this, null);
                PickTheFirstController();
                _fixture.Director.guiMaster_ImportRequested(this, Path.Combine(DirectorFixture.Here, "babelfish", "sample.mhz"));
            });

            Assert.Equal("Home", _fixture.Director.CurrentDevice.GetProjectXml().SelectSingleNode("configuratore/setup/projectName").InnerText);
            Assert.True(_fixture.Director.CurrentDevice.IsModified());
        }
    }
}
