using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Runtime.CompilerServices;
using CalraVia.GUI.PlantManager.GUI;
using CalraVia.GUI.PlantManager.Model;

namespace CalraVia.GUI.PlantManager
{
    /// <summary>
    /// A device dropped on the plant manager (from the searcher or the selector).
    /// </summary>
    public delegate void DeviceDroppedEventHandler(Device device);

    /// <summary>
    /// The selection of devices in the plant manager has changed.
    /// </summary>
    public delegate void DeviceSelectionChangedEventHandler(DeviceSelectionMode deviceSelectionMode);

    /// <summary>
    /// The plant manager: the devices of the plant and their selection. Its panel (_BTPlantManagerGUI,
    /// WPF) is made on first use.
    /// </summary>
    public class PlantManagerManager
    {
        #region Private Members
        private readonly ObservableCollection<Device> _devices = new ObservableCollection<Device>();
        private readonly List<Device> _selectedDevices = new List<Device>();
        // object, not the WPF type: Mono (no WPF) loads the class only when its fields' types load
        private object _btPlantManagerGUI;
        #endregion

        #region Events
        /// <summary>
        /// A device has been dropped on the panel: the director adds it to the plant.
        /// </summary>
        public event DeviceDroppedEventHandler DeviceDropped;

        /// <summary>
        /// The selection has changed: the director enables the plant menu for it.
        /// </summary>
        public event DeviceSelectionChangedEventHandler DeviceSelectionChanged;
        #endregion

        #region Properties
        /// <summary>
        /// The plant manager panel (WPF).
        /// </summary>
        public BTPlantManagerGUI _BTPlantManagerGUI
        {
            get
            {
                if (_btPlantManagerGUI == null)
                    _btPlantManagerGUI = new BTPlantManagerGUI(this);
                return (BTPlantManagerGUI)_btPlantManagerGUI;
            }
        }

        /// <summary>
        /// The devices of the plant.
        /// </summary>
        public ObservableCollection<Device> Devices
        {
            get { return _devices; }
        }

        /// <summary>
        /// The selected devices.
        /// </summary>
        public List<Device> SelectedDevices
        {
            get { return _selectedDevices; }
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Show a device of the plant; a device already shown (same Guid) is not added twice.
        /// </summary>
        /// <returns>True when the device has been added</returns>
        public bool AddDevice(Device device)
        {
            foreach (Device d in _devices)
            {
                if (d.Guid == device.Guid)
                    return false;
            }
            _devices.Add(device);
            return true;
        }

        /// <summary>
        /// Select (or deselect) all the devices.
        /// </summary>
        public void SelectAll(bool select)
        {
            List<Device> selection = select ? new List<Device>(_devices) : new List<Device>();
            SetSelection(selection);
            if (_btPlantManagerGUI != null)
                ShowSelectionOnPanel();
        }
        #endregion

        #region Internal Methods
        /// <summary>
        /// The selection made on the panel.
        /// </summary>
        internal void SetSelection(IEnumerable<Device> selection)
        {
            _selectedDevices.Clear();
            _selectedDevices.AddRange(selection);
            if (DeviceSelectionChanged != null)
                DeviceSelectionChanged(GetDeviceSelectionMode());
        }

        /// <summary>
        /// A device dropped on the panel.
        /// </summary>
        internal void OnDeviceDropped(Device device)
        {
            if (DeviceDropped != null)
                DeviceDropped(device);
        }
        #endregion

        #region Private Methods
        // apart from SelectAll, so that Mono (no WPF) compiles SelectAll without the WPF type
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ShowSelectionOnPanel()
        {
            ((BTPlantManagerGUI)_btPlantManagerGUI).ShowSelection();
        }

        private DeviceSelectionMode GetDeviceSelectionMode()
        {
            switch (_selectedDevices.Count)
            {
                case 0:
                    return DeviceSelectionMode.None;
                case 1:
                    return DeviceSelectionMode.Single;
                default:
                    return DeviceSelectionMode.Multiple;
            }
        }
        #endregion
    }
}
