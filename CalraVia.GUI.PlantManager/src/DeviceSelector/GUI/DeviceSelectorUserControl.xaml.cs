/*
 * Lists the manager's device types; dragging a selected type with the left button pressed starts a
 * copy drag carrying a new device built by the manager, which the plant manager panel takes on
 * drop.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using CalraVia.GUI.PlantManager.Model;

namespace CalraVia.GUI.DeviceSelector.GUI
{
    /// <summary>
    /// Device selector panel: the device types, dragged on the plant manager.
    /// </summary>
    public partial class DeviceSelectorUserControl : UserControl
    {
        #region Private Members
        private readonly DeviceSelectorManager _manager;
        #endregion

        internal DeviceSelectorUserControl(DeviceSelectorManager manager)
        {
            InitializeComponent();
            _manager = manager;
            deviceTypesListBox.ItemsSource = _manager.DeviceTypes;
        }

        private void DeviceTypesListBox_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            Device deviceType = deviceTypesListBox.SelectedItem as Device;
            // A move without the left button pressed, or before any type is selected, starts no
            // drag.
            if (e.LeftButton != MouseButtonState.Pressed || deviceType == null)
                return;

            DragDrop.DoDragDrop(deviceTypesListBox, new DataObject(typeof(Device), _manager.NewDevice(deviceType)), DragDropEffects.Copy);
        }
    }
}
