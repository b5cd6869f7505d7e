using System.Linq;
using System.Windows;
using System.Windows.Controls;
using CalraVia.GUI.PlantManager.Model;

namespace CalraVia.GUI.PlantManager.GUI
{
    /// <summary>
    /// Plant manager panel: the devices of the plant; devices are dropped on it from the searcher and the selector.
    /// </summary>
    public partial class BTPlantManagerGUI : UserControl
    {
        #region Private Members
        private readonly PlantManagerManager _manager;
        private bool _showingSelection;
        #endregion

        internal BTPlantManagerGUI(PlantManagerManager manager)
        {
            InitializeComponent();
            _manager = manager;
            devicesListView.ItemsSource = _manager.Devices;
        }

        /// <summary>
        /// Show the manager's selection in the list.
        /// </summary>
        internal void ShowSelection()
        {
            _showingSelection = true;
            devicesListView.SelectedItems.Clear();
            foreach (Device device in _manager.SelectedDevices)
                devicesListView.SelectedItems.Add(device);
            _showingSelection = false;
        }

        private void DevicesListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (_showingSelection)
                return;
            _manager.SetSelection(devicesListView.SelectedItems.Cast<Device>().ToList());
        }

        private void UserControl_Drop(object sender, DragEventArgs e)
        {
            Device device = e.Data.GetData(typeof(Device)) as Device;
            if (device != null)
                _manager.OnDeviceDropped(device);
        }
    }
}
