/*
 * Builds every menu item in code, with each click forwarding to AppHelper.Controller, and keeps
 * the WPF docking body in an untyped field that DockingControl fills on first use. SetText
 * relabels the form from the string table, and the languages menu also calls it after a change.
 * SetMenuItemVisibility, HidePlantManagerMenu, SetCommandStatus and EnablePlantMenu set visibility
 * and enabled state from the flags the caller passes. Every docking-panel method goes through
 * DockingControl, so whichever of them runs first creates and hosts the body.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using calravia.GUIMaster;
using calravia.GUIMaster.Managers.ModBasServerMenu;
using calravia.GUIMaster.Utilities;
using CalraVia.GUI.PlantManager.GUI;
using CalraVia.GUIMaster.Managers.LanguagesMenu;
using Janus.Windows.UI.StatusBar;

namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// The main window: the menus of the application commands (shown by MenuItems), the status bar,
    /// and the body, a WPF docking control (main panel, validator, searcher, selector) hosted in the form.
    /// Each menu command calls the AppController, which raises the GUIMaster event.
    /// The docking body is made on first use: WPF runs on Windows only, the menus and status bar also under Mono.
    /// </summary>
    public class MainForm : Form
    {
        #region Fields

        /// <summary>
        /// Internal so that other code in the assembly can update its panels: FileStatus, FileName
        /// (which springs to fill the width), ProjectValidity, a 150-pixel ProgressBar and
        /// LanguageId.
        /// </summary>
        internal UIStatusBar uiStatusBar;

        private MenuStrip menuStrip;
        /// <summary>
        /// Fills the space left by the menu strip and status bar, and holds the WPF host once
        /// DockingControl creates it.
        /// </summary>
        private Panel panelBody;

        private ToolStripMenuItem menuFile;
        private ToolStripMenuItem menuNewProject;
        private ToolStripMenuItem menuOpenProject;
        private ToolStripMenuItem menuSaveProject;
        private ToolStripMenuItem menuSaveProjectAs;
        /// <summary>
        /// Each separator is shown and hidden with the group it closes, so the File menu shows no
        /// stray lines.
        /// </summary>
        private ToolStripSeparator separatorProject;
        private ToolStripMenuItem menuNewPlant;
        private ToolStripMenuItem menuOpenPlant;
        private ToolStripMenuItem menuSavePlant;
        private ToolStripMenuItem menuSavePlantAs;
        private ToolStripSeparator separatorPlant;
        private ToolStripMenuItem menuImport;
        private ToolStripMenuItem menuPrintToFile;
        private ToolStripMenuItem menuCSVExport;
        private ToolStripSeparator separatorExit;
        private ToolStripMenuItem menuExit;

        private ToolStripMenuItem menuDevice;
        private ToolStripMenuItem menuUpload;
        private ToolStripMenuItem menuDownload;
        private ToolStripMenuItem menuUpdateFirmware;
        private ToolStripMenuItem menuDeviceInfo;
        private ToolStripMenuItem menuChangeDevice;

        /// <summary>
        /// Has its own type because it relabels and enables its submenu through its own SetText and
        /// SetCommandStatus.
        /// </summary>
        private ModBasServerMenuItem menuModBasServer;

        private ToolStripMenuItem menuPlant;
        private ToolStripMenuItem menuSelectAll;
        private ToolStripMenuItem menuDeselectAll;
        private ToolStripMenuItem menuAddDevice;
        private ToolStripMenuItem menuRemoveDevices;
        private ToolStripMenuItem menuExportDevice;
        private ToolStripMenuItem menuExportDeviceAs;
        private ToolStripMenuItem menuImportDevice;
        private ToolStripMenuItem menuConfigureDevice;

        private ToolStripMenuItem menuMatricial;
        private ToolStripMenuItem menuInitialMenuMatricial;

        /// <summary>
        /// Built with SetText as its relabel callback, so a language change relabels the whole
        /// form.
        /// </summary>
        private LanguagesMenuItem menuLanguages;

        private ToolStripMenuItem menuInfo;
        private ToolStripMenuItem menuAbout;

        // object, not WpfDockingControl: Mono (no WPF) loads the class only when its fields' types load
        private object _wpfDockingControl;

        #endregion

        #region Constructors

        /// <summary>
        /// InitializeComponent must run first, because it creates every field that the other
        /// methods use.
        /// </summary>
        public MainForm()
        {
            InitializeComponent();
            // Closing is cancelled whenever the controller's Exit returns false.
            FormClosing += MainForm_FormClosing;
        }

        #endregion

        #region Public Methods

        public void SetText()
        {
            // The title is the friendly name with underscores shown as spaces; for example, My_App
            // becomes My App.
            Text = AppAttributes.SoftwareFriendlyName.Replace('_', ' ');

            menuFile.Text = GenericUtilities.GetString("mainForm.menu.file");
            menuNewProject.Text = GenericUtilities.GetString("mainForm.menu.newProject");
            menuOpenProject.Text = GenericUtilities.GetString("mainForm.menu.openProject");
            menuSaveProject.Text = GenericUtilities.GetString("mainForm.menu.saveProject");
            menuSaveProjectAs.Text = GenericUtilities.GetString("mainForm.menu.saveProjectAs");
            menuNewPlant.Text = GenericUtilities.GetString("mainForm.menu.newPlant");
            menuOpenPlant.Text = GenericUtilities.GetString("mainForm.menu.openPlant");
            menuSavePlant.Text = GenericUtilities.GetString("mainForm.menu.savePlant");
            menuSavePlantAs.Text = GenericUtilities.GetString("mainForm.menu.savePlantAs");
            menuImport.Text = GenericUtilities.GetString("mainForm.menu.import");
            menuPrintToFile.Text = GenericUtilities.GetString("mainForm.menu.printToFile");
            menuCSVExport.Text = GenericUtilities.GetString("mainForm.menu.csvExport");
            menuExit.Text = GenericUtilities.GetString("mainForm.menu.exit");

            menuDevice.Text = GenericUtilities.GetString("mainForm.menu.device");
            menuUpload.Text = GenericUtilities.GetString("mainForm.menu.upload");
            menuDownload.Text = GenericUtilities.GetString("mainForm.menu.download");
            menuUpdateFirmware.Text = GenericUtilities.GetString("mainForm.menu.updateFirmware");
            menuDeviceInfo.Text = GenericUtilities.GetString("mainForm.menu.deviceInfo");
            menuChangeDevice.Text = GenericUtilities.GetString("mainForm.menu.changeDevice");

            // The Modbus and languages menus relabel their own entries.
            menuModBasServer.SetText();

            menuPlant.Text = GenericUtilities.GetString("mainForm.menu.plant");
            menuSelectAll.Text = GenericUtilities.GetString("mainForm.menu.selectAll");
            menuDeselectAll.Text = GenericUtilities.GetString("mainForm.menu.deselectAll");
            menuAddDevice.Text = GenericUtilities.GetString("mainForm.menu.addDevice");
            menuRemoveDevices.Text = GenericUtilities.GetString("mainForm.menu.removeDevices");
            menuExportDevice.Text = GenericUtilities.GetString("mainForm.menu.exportDevice");
            menuExportDeviceAs.Text = GenericUtilities.GetString("mainForm.menu.exportDeviceAs");
            menuImportDevice.Text = GenericUtilities.GetString("mainForm.menu.importDevice");
            menuConfigureDevice.Text = GenericUtilities.GetString("mainForm.menu.configureDevice");

            menuMatricial.Text = GenericUtilities.GetString("mainForm.menu.matricial");
            menuInitialMenuMatricial.Text = GenericUtilities.GetString("mainForm.menu.initialMenuMatricial");

            menuLanguages.SetText();

            menuInfo.Text = GenericUtilities.GetString("mainForm.menu.info");
            menuAbout.Text = GenericUtilities.GetString("mainForm.menu.about");

            // Only a docking body that already exists is localized here; calling DockingControl
            // instead would build one, and DockingControl localizes a new body itself.
            if (_wpfDockingControl != null)
                LocalizeDockingControl();
        }

        /// <summary>
        /// Shows the menus of the commands in menuItems
        /// </summary>
        public void SetMenuItemVisibility(MenuItems menuItems)
        {
            // Has needs every bit of the flag, so an item made of several bits is shown only when
            // all of them are set.
            bool project = Has(menuItems, MenuItems.ProjectOperations);
            menuNewProject.Visible = project;
            menuOpenProject.Visible = project;
            menuSaveProject.Visible = project;
            menuSaveProjectAs.Visible = project;
            separatorProject.Visible = project;

            menuImport.Visible = Has(menuItems, MenuItems.BabelFishImportOperation);
            menuPrintToFile.Visible = Has(menuItems, MenuItems.PrintToFileOperation);
            menuCSVExport.Visible = Has(menuItems, MenuItems.CsvExport);
            menuDevice.Visible = Has(menuItems, MenuItems.DeviceOperations);
            menuModBasServer.Visible = Has(menuItems, MenuItems.ModBusOperations);
            menuMatricial.Visible = Has(menuItems, MenuItems.MatricialDigitalOperations);
            menuLanguages.Visible = Has(menuItems, MenuItems.Languages);
            menuInfo.Visible = Has(menuItems, MenuItems.Info);

            // The plant commands follow the same flags unless HidePlantManagerMenu is later called
            // with hide set to true.
            HidePlantManagerMenu(menuItems, false);
        }

        /// <summary>
        /// Hides the plant commands, or shows them when menuItems has them
        /// </summary>
        public void HidePlantManagerMenu(MenuItems menuItems, bool hide)
        {
            // hide overrides the flags; with hide false, the plant group and the Plant menu show
            // exactly when PlantManagerAndSearcher is in menuItems.
            bool plant = !hide && Has(menuItems, MenuItems.PlantManagerAndSearcher);
            menuNewPlant.Visible = plant;
            menuOpenPlant.Visible = plant;
            menuSavePlant.Visible = plant;
            menuSavePlantAs.Visible = plant;
            separatorPlant.Visible = plant;
            menuPlant.Visible = plant;
        }

        /// <summary>
        /// Enables the commands that need a device (not the nothing panel); monitoring starts and stops in turn
        /// </summary>
        public void SetCommandStatus(bool nothingPanelVisible, bool monitoring)
        {
            // For example, with a device shown during monitoring, Save, Print and CSV export stay
            // enabled while Import and every Device command are disabled.
            bool deviceShown = !nothingPanelVisible;
            menuSaveProject.Enabled = deviceShown;
            menuSaveProjectAs.Enabled = deviceShown;
            menuImport.Enabled = deviceShown && !monitoring;
            menuPrintToFile.Enabled = deviceShown;
            menuCSVExport.Enabled = deviceShown;
            // The loop covers every entry of the Device menu, so all five device commands share
            // one rule.
            foreach (ToolStripItem item in menuDevice.DropDownItems)
            {
                item.Enabled = deviceShown && !monitoring;
            }
            menuModBasServer.SetCommandStatus(deviceShown, monitoring);
        }

        /// <summary>
        /// Enables the plant commands that the selection of devices allows
        /// </summary>
        public void EnablePlantMenu(DeviceSelectionMode deviceSelectionMode)
        {
            // Single enables all four commands, None disables all of them, and any other mode
            // enables only Remove.
            bool any = deviceSelectionMode != DeviceSelectionMode.None;
            bool single = deviceSelectionMode == DeviceSelectionMode.Single;
            menuRemoveDevices.Enabled = any;
            menuExportDevice.Enabled = single;
            menuExportDeviceAs.Enabled = single;
            menuConfigureDevice.Enabled = single;
        }

        public void AddWindowsFormControlToMainPanel(Control control)
        {
            DockingControl().AddWindowsFormControlToMainPanel(control);
        }

        public void AddWpfControlToMainPanel(System.Windows.Controls.UserControl control)
        {
            DockingControl().AddWpfControlToMainPanel(control);
        }

        public void AddValidator(System.Windows.Controls.UserControl validator)
        {
            DockingControl().AddValidator(validator);
        }

        public void SetValidatorVisibility(bool visible)
        {
            DockingControl().ShowValidator(visible);
        }

        public void AddSearcher(System.Windows.Controls.UserControl searcher)
        {
            DockingControl().AddSearcher(searcher);
        }

        public void AddSelector(System.Windows.Controls.UserControl selector)
        {
            DockingControl().AddSelector(selector);
        }

        /// <summary>
        /// Reads the pane fields of the docking control directly, so pinning also creates the body
        /// if it does not exist yet.
        /// </summary>
        public void PinSearcher(bool pin)
        {
            DockingControl().radPaneSearcher.IsPinned = pin;
        }

        public void PinSelector(bool pin)
        {
            DockingControl().radPaneSelector.IsPinned = pin;
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// For example, menuItems A|B with item A gives true, while item A|C gives false because C
        /// is missing.
        /// </summary>
        private static bool Has(MenuItems menuItems, MenuItems item)
        {
            return (menuItems & item) == item;
        }

        /// <summary>
        /// The docking body, made and hosted on first use
        /// </summary>
        private WpfDockingControl DockingControl()
        {
            // The field is only ever set here and never cleared, so each form builds its body at
            // most once.
            if (_wpfDockingControl == null)
            {
                WpfDockingControl docking = new WpfDockingControl();
                panelBody.Controls.Add(new BTWPFHoster(docking));
                _wpfDockingControl = docking;
                docking.Localize();
            }
            // The cast holds because this method is the only place that assigns the field, always
            // with a WpfDockingControl.
            return (WpfDockingControl)_wpfDockingControl;
        }

        private void LocalizeDockingControl()
        {
            ((WpfDockingControl)_wpfDockingControl).Localize();
        }

        private void MainForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (!AppHelper.Controller.Exit(true))
                e.Cancel = true;
        }

        /// <summary>
        /// Sets only the name and the click handler; the item's text stays empty until SetText
        /// runs.
        /// </summary>
        private ToolStripMenuItem Command(string name, EventHandler click)
        {
            ToolStripMenuItem item = new ToolStripMenuItem { Name = name };
            item.Click += click;
            return item;
        }

        /// <summary>
        /// Controls are added body first because WinForms docks the last-added controls first,
        /// which leaves the Fill panel only the space the other controls leave.
        /// </summary>
        private void InitializeComponent()
        {
            menuNewProject = Command("menuNewProject", (s, e) => AppHelper.Controller.NewProject());
            menuOpenProject = Command("menuOpenProject", (s, e) => AppHelper.Controller.OpenProject());
            menuSaveProject = Command("menuSaveProject", (s, e) => AppHelper.Controller.SaveProject(false));
            menuSaveProjectAs = Command("menuSaveProjectAs", (s, e) => AppHelper.Controller.SaveProject(true));
            separatorProject = new ToolStripSeparator();
            menuNewPlant = Command("menuNewPlant", (s, e) => AppHelper.Controller.NewPlant());
            menuOpenPlant = Command("menuOpenPlant", (s, e) => AppHelper.Controller.OpenPlant());
            menuSavePlant = Command("menuSavePlant", (s, e) => AppHelper.Controller.SavePlant(false));
            menuSavePlantAs = Command("menuSavePlantAs", (s, e) => AppHelper.Controller.SavePlant(true));
            separatorPlant = new ToolStripSeparator();
            menuImport = Command("menuImport", (s, e) => AppHelper.Controller.Import());
            menuPrintToFile = Command("menuPrintToFile", (s, e) => AppHelper.Controller.PrintToFile());
            menuCSVExport = Command("menuCSVExport", (s, e) => AppHelper.Controller.DoCSVExport());
            separatorExit = new ToolStripSeparator();
            menuExit = Command("menuExit", (s, e) => Close());
            menuFile = new ToolStripMenuItem { Name = "menuFile" };
            menuFile.DropDownItems.AddRange(new ToolStripItem[]
            {
                menuNewProject, menuOpenProject, menuSaveProject, menuSaveProjectAs, separatorProject,
                menuNewPlant, menuOpenPlant, menuSavePlant, menuSavePlantAs, separatorPlant,
                menuImport, menuPrintToFile, menuCSVExport, separatorExit, menuExit
            });

            menuUpload = Command("menuUpload", (s, e) => AppHelper.Controller.DoUpload());
            menuDownload = Command("menuDownload", (s, e) => AppHelper.Controller.DoDownload());
            menuUpdateFirmware = Command("menuUpdateFirmware", (s, e) => AppHelper.Controller.DoUpdateFirmware());
            menuDeviceInfo = Command("menuDeviceInfo", (s, e) => AppHelper.Controller.DoRequestDeviceInfo());
            menuChangeDevice = Command("menuChangeDevice", (s, e) => AppHelper.Controller.ChangeDevice());
            menuDevice = new ToolStripMenuItem { Name = "menuDevice" };
            menuDevice.DropDownItems.AddRange(new ToolStripItem[] { menuUpload, menuDownload, menuUpdateFirmware, menuDeviceInfo, menuChangeDevice });

            menuModBasServer = new ModBasServerMenuItem();

            menuSelectAll = Command("menuSelectAll", (s, e) => AppHelper.Controller.PMSelectAll(true));
            menuDeselectAll = Command("menuDeselectAll", (s, e) => AppHelper.Controller.PMSelectAll(false));
            menuAddDevice = Command("menuAddDevice", (s, e) => AppHelper.Controller.AddDevice());
            menuRemoveDevices = Command("menuRemoveDevices", (s, e) => AppHelper.Controller.RemoveDevices());
            menuExportDevice = Command("menuExportDevice", (s, e) => AppHelper.Controller.ExportDevice(true, false));
            menuExportDeviceAs = Command("menuExportDeviceAs", (s, e) => AppHelper.Controller.ExportDevice(true, true));
            menuImportDevice = Command("menuImportDevice", (s, e) => AppHelper.Controller.ImportDevice());
            menuConfigureDevice = Command("menuConfigureDevice", (s, e) => AppHelper.Controller.ConfigureDevice());
            menuPlant = new ToolStripMenuItem { Name = "menuPlant" };
            menuPlant.DropDownItems.AddRange(new ToolStripItem[]
            {
                menuSelectAll, menuDeselectAll, new ToolStripSeparator(), menuAddDevice, menuRemoveDevices,
                menuExportDevice, menuExportDeviceAs, menuImportDevice, menuConfigureDevice
            });

            menuInitialMenuMatricial = Command("menuInitialMenuMatricial", (s, e) => AppHelper.Controller.CallInitialMenuMatricial());
            menuMatricial = new ToolStripMenuItem { Name = "menuMatricial" };
            menuMatricial.DropDownItems.Add(menuInitialMenuMatricial);

            menuLanguages = new LanguagesMenuItem(this, SetText) { Name = "menuLanguages" };

            menuAbout = Command("menuAbout", (s, e) => AppHelper.Controller.ShowAppInfo());
            menuInfo = new ToolStripMenuItem { Name = "menuInfo" };
            menuInfo.DropDownItems.Add(menuAbout);

            menuStrip = new MenuStrip { Name = "menuStrip" };
            menuStrip.Items.AddRange(new ToolStripItem[] { menuFile, menuDevice, menuModBasServer, menuPlant, menuMatricial, menuLanguages, menuInfo });

            uiStatusBar = new UIStatusBar { Name = "uiStatusBar" };
            uiStatusBar.Panels.Add(new UIStatusBarPanel("FileStatus"));
            uiStatusBar.Panels.Add(new UIStatusBarPanel("FileName") { Spring = true });
            uiStatusBar.Panels.Add(new UIStatusBarPanel("ProjectValidity"));
            uiStatusBar.Panels.Add(new UIStatusBarPanel("ProgressBar") { Control = new ProgressBar { Width = 150 } });
            uiStatusBar.Panels.Add(new UIStatusBarPanel("LanguageId"));

            panelBody = new Panel { Name = "panelBody", Dock = DockStyle.Fill };

            SuspendLayout();
            Controls.Add(panelBody);
            Controls.Add(uiStatusBar);
            Controls.Add(menuStrip);
            MainMenuStrip = menuStrip;
            ClientSize = new Size(1024, 740);
            StartPosition = FormStartPosition.CenterScreen;
            Name = "MainForm";
            Tag = "mainForm";
            ResumeLayout(false);
            PerformLayout();
        }

        #endregion
    }
}
