/*
 * Builds the Modbus submenu of five entries and a separator, with each click forwarding to
 * AppHelper.Controller. It gives the main form two calls: SetText for the labels and
 * SetCommandStatus for the enabled state. The entries are internal readonly fields, so other code
 * in the assembly can reach them but cannot replace them.
 */
using System.Windows.Forms;
using calravia.GUIMaster.Utilities;

namespace calravia.GUIMaster.Managers.ModBasServerMenu
{
    /// <summary>
    /// Menu of the Modbus device: start/stop monitoring, the nodes shown, the tests, the device log.
    /// </summary>
    internal class ModBasServerMenuItem : ToolStripMenuItem
    {
        internal readonly ToolStripMenuItem StartMonitoring = new ToolStripMenuItem { Name = "startMonitoring" };
        internal readonly ToolStripMenuItem StopMonitoring = new ToolStripMenuItem { Name = "stopMonitoring" };
        internal readonly ToolStripMenuItem ModBasNodes = new ToolStripMenuItem { Name = "modBasNodes" };
        internal readonly ToolStripMenuItem Tests = new ToolStripMenuItem { Name = "tests" };
        /// <summary>
        /// CheckOnClick flips Checked before Click is raised, so the click handler passes the new
        /// state to DoActivateLogs.
        /// </summary>
        internal readonly ToolStripMenuItem Logging = new ToolStripMenuItem { Name = "logging", CheckOnClick = true };

        internal ModBasServerMenuItem()
        {
            Name = "modBasServerMenu";
            // The separator has no field, so only the named entries are relabeled and enabled
            // later.
            DropDownItems.AddRange(new ToolStripItem[] { StartMonitoring, StopMonitoring, new ToolStripSeparator(), ModBasNodes, Tests, Logging });
            StartMonitoring.Click += (s, e) => AppHelper.Controller.BeginMonitoring();
            StopMonitoring.Click += (s, e) => AppHelper.Controller.StopMonitoring();
            ModBasNodes.Click += (s, e) => AppHelper.Controller.ShowModBasNodes();
            Tests.Click += (s, e) => AppHelper.Controller.DoTestSelectionAndExecution();
            Logging.Click += (s, e) => AppHelper.Controller.DoActivateLogs(Logging.Checked);
        }

        /// <summary>
        /// The main form's SetText calls this, so the submenu follows language changes.
        /// </summary>
        internal void SetText()
        {
            Text = GenericUtilities.GetString("mainForm.menu.modbus");
            StartMonitoring.Text = GenericUtilities.GetString("mainForm.menu.startMonitoring");
            StopMonitoring.Text = GenericUtilities.GetString("mainForm.menu.stopMonitoring");
            ModBasNodes.Text = GenericUtilities.GetString("mainForm.menu.modBasNodes");
            Tests.Text = GenericUtilities.GetString("mainForm.menu.tests");
            Logging.Text = GenericUtilities.GetString("mainForm.menu.logging");
        }

        /// <summary>
        /// Commands that need a device; monitoring starts and stops in turn
        /// </summary>
        internal void SetCommandStatus(bool deviceShown, bool monitoring)
        {
            // For example, with a device shown during monitoring, only Stop, Nodes and Logging are
            // enabled; with no device shown, every entry is disabled.
            StartMonitoring.Enabled = deviceShown && !monitoring;
            StopMonitoring.Enabled = deviceShown && monitoring;
            ModBasNodes.Enabled = deviceShown;
            Tests.Enabled = deviceShown && !monitoring;
            Logging.Enabled = deviceShown;
        }
    }
}
