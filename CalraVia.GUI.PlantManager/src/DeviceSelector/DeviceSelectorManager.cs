using System;
using System.Collections.Generic;
using calravia.GUIMaster.Common;
using CalraVia.GUI.DeviceSelector.GUI;
using CalraVia.GUI.PlantManager;
using CalraVia.GUI.PlantManager.Model;

namespace CalraVia.GUI.DeviceSelector
{
    /// <summary>
    /// The device selector: the device types of the plant manager XML, which the user drags on the
    /// plant manager to add a new device. Its panel (DeviceSelectorGUI, WPF) is made on first use.
    /// </summary>
    public class DeviceSelectorManager
    {
        #region Private Members
        private readonly List<Device> _deviceTypes;
        // object, not the WPF type: Mono (no WPF) loads the class only when its fields' types load
        private object _deviceSelectorGUI;
        #endregion

        /// <summary>
        /// Create the selector on the device types of the plant manager XML.
        /// </summary>
        /// <param name="plantManagerXmlFileName">Plant manager XML (appParams plantManager/confFile)</param>
        public DeviceSelectorManager(string plantManagerXmlFileName)
        {
            _deviceTypes = PlantManagerConf.ReadDeviceTypes(plantManagerXmlFileName);
        }

        #region Properties
        /// <summary>
        /// The selector panel (WPF).
        /// </summary>
        public DeviceSelectorUserControl DeviceSelectorGUI
        {
            get
            {
                if (_deviceSelectorGUI == null)
                    _deviceSelectorGUI = new DeviceSelectorUserControl(this);
                return (DeviceSelectorUserControl)_deviceSelectorGUI;
            }
        }

        /// <summary>
        /// The device types offered (Id, DeviceType and default ProjectName set).
        /// </summary>
        public List<Device> DeviceTypes
        {
            get { return _deviceTypes; }
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// A new device of a type offered, as it is dropped on the plant manager.
        /// </summary>
        public Device NewDevice(Device deviceType)
        {
            return new Device
            {
                Guid = Guid.NewGuid(),
                Id = deviceType.Id,
                DeviceType = deviceType.DeviceType,
                ProjectName = deviceType.ProjectName,
                DragAndDropSender = DragAndDropSender.DeviceSelector
            };
        }
        #endregion
    }
}
