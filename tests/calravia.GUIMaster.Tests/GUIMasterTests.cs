/*
 * Builds one GUIMaster through the director's factory and drives it as a user would. The build
 * creates the log and an ini file, and forces the en-US UI culture. Through reflection it installs
 * an uninitialized AppController as the singleton, calls the factory, and then hands that
 * controller the main form and the status bar. Helpers find menu items anywhere in the menu tree
 * by name, find status-bar panels by key, and identify a placeholder icon by the red value of its
 * first pixel. Every test shares the one GUIMaster, so state left by one test, such as the
 * language, is seen by the next.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;
using System.Windows.Forms;
using calravia.GUIMaster;
using calravia.GUIMaster.GUIControls;
using calravia.GUIMaster.Managers;
using calravia.GUIMaster.Utilities;
using CalraVia.Core.Exceptions;
using CalraVia.GUI.PlantManager;
using CalraVia.GUI.PlantManager.Model;
using CalraVia.GUI.Template.v2;
using CalraVia.GUIDirector.Factories;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager.Model.Tests;
using Janus.Windows.UI.StatusBar;
using Xunit;

namespace calravia.GUIMaster.Tests
{
    /// <summary>
    /// The main window's jobs through the GUIMaster that the director's factory makes (menus, status bar,
    /// language), and a mistake the status bar checks for. Under Mono without WPF.
    /// </summary>
    public class GUIMasterTests
    {
        /// <summary>
        /// Static, because xUnit creates a new class instance for every test; the lock ensures only
        /// the first constructor builds the GUIMaster.
        /// </summary>
        private static readonly object _lock = new object();
        private static GUIMaster _guiMaster;

        /// <summary>
        /// Per-test record of raised events as name and parameter pairs, in the order they fired.
        /// </summary>
        private readonly List<KeyValuePair<string, object>> _raised = new List<KeyValuePair<string, object>>();

        public GUIMasterTests()
        {
            lock (_lock)
            {
                if (_guiMaster == null)
                {
                    _guiMaster = MakeGUIMaster();
                }
            }
        }

        private static GUIMaster MakeGUIMaster()
        {
            LogManager.CreateLogFile();
            IniFileManager.CreateIni(Path.Combine(Path.GetTempPath(), "GUIMasterTests.ini"));
            // With the en-US culture, the window starts in English, as the language panel test
            // expects.
            Thread.CurrentThread.CurrentUICulture = new CultureInfo("en-US");

            // Mono has no WPF: the controller's BuildGUI (docking body, WPF validity panel) cannot run there, so the
            // controller singleton is made without its constructor and then given the form and status bar GUIMaster makes.
            object controller = FormatterServices.GetUninitializedObject(typeof(AppController));
            // The static _instance field is set, with a null target, before the factory runs; the
            // assert after the factory confirms AppHelper.Controller sees it.
            SetField(typeof(AppController), null, "_instance", controller);

            Hashtable appAttributes = new Hashtable
            {
                { "link", "http://localhost" },
                { "brand", "CalraVia" },
                { "softwareFriendlyName", "Calra_Via_Configurator" },
                { "appLanguages", "en,it" },
                { "nothingImagePath", null },
                { "askUserWhenClosing", false }
            };
            // The factory returns the module as an object, which is cast to GUIMaster.
            GUIMaster guiMaster = (GUIMaster)new GUIMasterFactory().GetModule(new BTThemeParser(), appAttributes, false, true,
                (MenuItems)0x3FF, null, null, GuiMasterVisualMode.Nothing, null, null, null, null);

            Assert.NotNull(AppHelper.Controller);
            // The form and status bar exist only after the factory has run, so they are patched
            // into the controller's private fields afterward.
            SetField(typeof(AppController), controller, "_mainForm", AppHelper.AppMainForm);
            SetField(typeof(AppController), controller, "_statusbarManager", StatusBarManager.GetInstance(null));
            return guiMaster;
        }

        private static void SetField(Type type, object target, string name, object value)
        {
            // The binding flags cover both static and instance fields, so one helper sets the
            // static _instance (target null) and the controller's own fields.
            type.GetField(name, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static).SetValue(target, value);
        }

        private static ToolStripMenuItem Menu(string name)
        {
            // Single() requires the name to appear exactly once in the whole menu tree.
            return Find(AppHelper.AppMainForm.MainMenuStrip.Items, name).Single();
        }

        /// <summary>
        /// Depth-first search that recurses into each item's DropDownItems; items that are not
        /// ToolStripMenuItem are skipped together with their children.
        /// </summary>
        private static IEnumerable<ToolStripMenuItem> Find(ToolStripItemCollection items, string name)
        {
            foreach (ToolStripMenuItem item in items.OfType<ToolStripMenuItem>())
            {
                if (item.Name == name)
                    yield return item;
                foreach (ToolStripMenuItem child in Find(item.DropDownItems, name))
                    yield return child;
            }
        }

        private static UIStatusBarPanel Panel(string key)
        {
            return AppHelper.AppMainForm.uiStatusBar.Panels[key];
        }

        /// <summary>The placeholders are transparent; the colour under the transparency tells them apart.</summary>
        private static int Icon(string key)
        {
            // Reads the red channel of pixel (0,0): the tests expect 1 to 3 for file status and 4
            // or 5 for validity.
            return ((Bitmap)Panel(key).Image).GetPixel(0, 0).R;
        }

        private GUICommandEventHandler Record(string name)
        {
            // Each handler captures its own name, so the record shows which event fired and with
            // what parameter.
            return (sender, param) => _raised.Add(new KeyValuePair<string, object>(name, param));
        }

        [Fact]
        public void EachMenuCommandRaisesItsEventWithItsParameter()
        {
            GUIMaster gm = _guiMaster;
            gm.NewProjectRequested += Record("NewProject");
            gm.OpenProjectRequested += Record("OpenProject");
            gm.SaveProjectRequested += Record("SaveProject");
            gm.AppInfoRequested += Record("AppInfo");
            gm.UploadRequested += Record("Upload");
            gm.DownloadRequested += Record("Download");
            gm.UpdateFirmwareRequested += Record("UpdateFirmware");
            gm.DeviceInfoRequested += Record("DeviceInfo");
            gm.ChangeDeviceRequested += Record("ChangeDevice");
            gm.PrintToFileRequested += Record("PrintToFile");
            gm.CSVExportRequested += Record("CSVExport");
            gm.TestSelectionAndRunSelected += Record("Tests");
            gm.ActivateLoggingRequested += Record("ActivateLogging");
            gm.BeginMonitoringRequested += Record("BeginMonitoring");
            gm.StopMonitoringRequested += Record("StopMonitoring");
            gm.InitialMenuMatricialRequested += Record("InitialMenuMatricial");
            gm.NewPlantRequested += Record("NewPlant");
            gm.OpenPlantRequested += Record("OpenPlant");
            gm.SavePlantRequested += Record("SavePlant");
            gm.AddDeviceRequested += Record("AddDevice");
            gm.RemoveDeviceRequested += Record("RemoveDevice");
            gm.ExportDeviceRequested += Record("ExportDevice");
            gm.ImportDeviceRequested += Record("ImportDevice");
            gm.ConfigureDeviceRequested += Record("ConfigureDevice");
            gm.GUIClosed += (sender, isSaveRequested) => _raised.Add(new KeyValuePair<string, object>("GUIClosed", isSaveRequested));

            var expected = new List<KeyValuePair<string, object>>();
            // Each click appends its expected pair, so the expected list follows the click order.
            // The comparison checks both order and parameters: Save gives false, Save As gives
            // true.
            Action<string, string, object> click = (menu, evt, param) =>
            {
                Menu(menu).PerformClick();
                expected.Add(new KeyValuePair<string, object>(evt, param));
            };

            // project
            click("menuNewProject", "NewProject", null);
            click("menuOpenProject", "OpenProject", null);
            click("menuSaveProject", "SaveProject", false);
            click("menuSaveProjectAs", "SaveProject", true);
            click("menuAbout", "AppInfo", null);
            click("menuPrintToFile", "PrintToFile", null);
            click("menuCSVExport", "CSVExport", null);
            // device
            click("menuUpload", "Upload", null);
            click("menuDownload", "Download", null);
            click("menuUpdateFirmware", "UpdateFirmware", null);
            click("menuDeviceInfo", "DeviceInfo", null);
            click("menuChangeDevice", "ChangeDevice", null);
            // Modbus, matrix
            click("tests", "Tests", null);
            click("logging", "ActivateLogging", true);
            click("startMonitoring", "BeginMonitoring", null);
            // Upload stays disabled while monitoring runs; stopping monitoring comes next.
            Assert.False(Menu("menuUpload").Enabled);
            click("stopMonitoring", "StopMonitoring", null);
            click("menuInitialMenuMatricial", "InitialMenuMatricial", null);
            // plant
            click("menuNewPlant", "NewPlant", null);
            click("menuOpenPlant", "OpenPlant", null);
            click("menuSavePlant", "SavePlant", false);
            click("menuSavePlantAs", "SavePlant", true);
            click("menuAddDevice", "AddDevice", null);
            click("menuRemoveDevices", "RemoveDevice", null);
            click("menuImportDevice", "ImportDevice", null);
            click("menuConfigureDevice", "ConfigureDevice", null);
            Assert.Equal(expected, _raised);

            _raised.Clear();
            Menu("menuExportDevice").PerformClick();
            Menu("menuExportDeviceAs").PerformClick();
            // The export parameter is a List<bool>: index 1 is false for Export and true for
            // Export As, and index 0 is true for both.
            Assert.Equal(new[] { false, true }, _raised.Select(r => ((List<bool>)r.Value)[1]));
            Assert.All(_raised, r => Assert.True(r.Key == "ExportDevice" && ((List<bool>)r.Value)[0]));

            _raised.Clear();
            // Hiding the plant menu, then showing it again through the visibility flags, also
            // shows that modBasServerMenu stays unavailable under those flags.
            gm.HidePlantManagerMenu(true);
            Assert.False(Menu("menuPlant").Available);
            AppHelper.AppMainForm.SetMenuItemVisibility(MenuItems.ProjectOperations | MenuItems.PlantManagerAndSearcher);
            Assert.True(Menu("menuPlant").Available);
            Assert.False(Menu("modBasServerMenu").Available);
        }

        [Fact]
        public void PlantMenusFollowTheSelectionOfThePlantManager()
        {
            // the plant manager's selection handed to the GUIMaster as the director's CreateModules wires it
            PlantManagerManager plantManager = new PlantManagerManager();
            // Wires the plant manager's selection to EnablePlantMenu, so menu state follows every
            // selection change.
            plantManager.DeviceSelectionChanged += mode => _guiMaster.EnablePlantMenu(mode);
            plantManager.AddDevice(new Device { Guid = Guid.NewGuid() });
            plantManager.AddDevice(new Device { Guid = Guid.NewGuid() });

            // With two devices selected, Remove is enabled but Configure is not; with none
            // selected, Remove is disabled.
            plantManager.SelectAll(true);
            Assert.True(Menu("menuRemoveDevices").Enabled);
            Assert.False(Menu("menuConfigureDevice").Enabled);
            plantManager.SelectAll(false);
            Assert.False(Menu("menuRemoveDevices").Enabled);

            // one device selected: every plant command, as the other tests find them
            plantManager.Devices.RemoveAt(1);
            plantManager.SelectAll(true);
            Assert.True(Menu("menuRemoveDevices").Enabled && Menu("menuConfigureDevice").Enabled && Menu("menuExportDevice").Enabled);
        }

        [Fact]
        public void StatusBarShowsStatusValidityFileNameAndLanguage()
        {
            GUIMaster gm = _guiMaster;
            Assert.Equal("English", Panel("LanguageId").Text);

            // NotSaved maps to icon 1, Saved|Modified to 3 and Saved to 2; setting the file name
            // leaves the status icon at 3.
            gm.SetProjectStatus(ProjectStatus.NotSaved);
            Assert.Equal(1, Icon("FileStatus"));
            gm.SetProjectStatus(ProjectStatus.Saved | ProjectStatus.Modified);
            Assert.Equal(3, Icon("FileStatus"));
            gm.SetFileName("/projects/kitchen.prj");
            Assert.Equal("/projects/kitchen.prj", Panel("FileName").Text);
            Assert.Equal(3, Icon("FileStatus"));
            gm.SetProjectStatus(ProjectStatus.Saved);
            Assert.Equal(2, Icon("FileStatus"));

            // True validity shows icon 4 and false shows icon 5.
            gm.SetProjectValidity(true);
            Assert.Equal(4, Icon("ProjectValidity"));
            gm.SetProjectValidity(false);
            Assert.Equal(5, Icon("ProjectValidity"));
        }

        [Fact]
        public void LanguageChangeAsksForConfirmationAndRelabelsTheWindow()
        {
            GUIMaster gm = _guiMaster;
            // The confirmation handler returns this flag; while it is false, the request is asked
            // but the language is not changed.
            bool answer = false;
            var asked = new List<object>();
            var changed = new List<string>();
            gm.ConfirmLanguageChangedRequested += language => { asked.Add(language); return answer; };
            gm.GUILanguageChanged += (sender, language) => { changed.Add(language); return true; };

            // Refused: the request is recorded, GUILanguageChanged does not fire, and the menu
            // stays English.
            Menu("it").PerformClick();
            Assert.Equal(new object[] { "it" }, asked);
            Assert.Empty(changed);
            Assert.Equal("Device", Menu("menuDevice").Text);

            // the window's own Italian string table
            answer = true;
            Menu("it").PerformClick();
            Assert.Equal(new[] { "it" }, changed);
            Assert.Equal("Dispositivo", Menu("menuDevice").Text);
            Assert.Equal("Italiano", Panel("LanguageId").Text);
            Assert.True(Menu("it").Checked);
            // The chosen language is also saved to the ini file.
            Assert.Equal("it", IniFileManager.GetLanguage());

            // Switching back to English restores the labels; since the GUIMaster is shared, this
            // also leaves later tests in English.
            Menu("en").PerformClick();
            Assert.Equal("Device", Menu("menuDevice").Text);
            Assert.Equal(new[] { "it", "en" }, changed);
        }

        [Fact]
        public void BabelFishPickerListsTheObjectsAndGivesTheTickedOne()
        {
            Assert.NotNull(_guiMaster);
            object kitchen = new object();
            object garage = new object();
            var objects = new List<FormObject>
            {
                new FormObject { Obj = kitchen, UnivocalCode = "12", UserDescription = "Kitchen", MacAddress = "00:03:50:00:00:12", LanIpAddress = "192.168.1.12" },
                new FormObject { Obj = garage, UnivocalCode = "13", UserDescription = "Garage", MacAddress = "00:03:50:00:00:13", LanIpAddress = "192.168.1.13" }
            };
            using (SelectBabelFishObject form = new SelectBabelFishObject(objects))
            {
                form.Show();
                // The UnivocalCode column is captioned "Code", and the rows keep the order of the
                // list given.
                Assert.Equal("Code", form.nodeGrid.RootTable.Columns["UnivocalCode"].Caption);
                Janus.Windows.GridEX.GridEXRow[] rows = form.nodeGrid.GetRows();
                Assert.Equal(new object[] { "12", "13" }, rows.Select(r => r.Cells["UnivocalCode"].Value));
                Assert.Equal("Garage", rows[1].Cells["UserDescription"].Value);

                // Ticking the grid cell writes back into the FormObject's Selected property.
                rows[1].Cells["Selected"].Value = true;
                Assert.True(objects[1].Selected);
                ((Button)typeof(SelectBabelFishObject).GetField("uiButtonOK", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form)).PerformClick();
                // The OK button is a private field, reached by reflection; clicking it sets
                // DialogResult.OK and returns the ticked entry's Obj.
                Assert.Equal(DialogResult.OK, form.DialogResult);
                Assert.Same(garage, form.SelectedObject);
            }
        }

        /// <summary>
        /// Looks up the private instance field on the object's runtime type.
        /// </summary>
        private static object GetField(object target, string name)
        {
            return target.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(target);
        }

        [Fact]
        public void ModbusTestDialogShowsTheParametersOfTheChosenTest()
        {
            Assert.NotNull(_guiMaster);
            Test relay = new Test(1, "Relay", "Switches the relay");
            relay.ParameterList.Add(new TestParameter("1", "Channel", ParameterType.NumericRange, "2"));
            relay.ParameterList.Add(new TestParameter("2", "State", ParameterType.StringCollection, "On"));
            // Two tests; the list selection at index 1 below picks "Relay" with its two
            // parameters.
            var tests = new CalraVia.Protocol.ProtocolManager.Model.Tests.Tests { new Test(0, "Led", "Lights the led"), relay };
            using (ModbusTestForm form = new ModbusTestForm())
            {
                form.Init(tests, null);
                form.Show();
                object control = GetField(form, "modbusTestControl1");
                ((ListBox)GetField(control, "_testList")).SelectedIndex = 1;

                PrpModbusTest grid = (PrpModbusTest)GetField(control, "_prpModbusTest");
                Assert.Equal("Relay", grid.RootEnum.Property.DisplayName);
                Assert.Equal(3, grid.Id);
                // In the grid the Channel parameter is found at id 2 and State at id 3; the
                // StringCollection State value is read-only.
                Assert.Equal("Channel", grid.FindProperty(2).Property.DisplayName);
                Assert.Equal("2", grid.FindProperty(2).Property.Value.DisplayStringWithoutLook);
                Assert.Equal("On", grid.FindProperty(3).Property.Value.DisplayStringWithoutLook);
                Assert.True(grid.FindProperty(3).Property.Value.ReadOnly);
                // UnInit is called before the form is disposed.
                form.UnInit();
            }
        }

        [Fact]
        public void StatusBarWithoutABarIsAnInternalError()
        {
            Assert.NotNull(_guiMaster);
            // After the instance is released, GetInstance(null) has no bar to use and throws
            // BTException with "Internal error".
            StatusBarManager.ReleaseInstance();
            BTException ex = Assert.Throws<BTException>(() => StatusBarManager.GetInstance(null));
            Assert.Equal("Internal error", ex.Message);
        }
    }
}
