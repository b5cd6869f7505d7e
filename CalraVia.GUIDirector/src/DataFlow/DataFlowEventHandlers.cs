using System.Collections.Generic;
using System.Xml;
using CalraVia.GUIMasterCommon;
using CalraVia.SVM.Model;
using System;
using System.Windows.Forms;
using System.Xml.XPath;
using CalraVia.GUIDirector.Factories;
using CalraVia.SVM;
using CalraVia.Core;
using CalraVia.Core.Resources;
using CalraVia.Core.Logging;

// PlantManager references
using CalraVia.GUI.Template.v2;


namespace CalraVia.GUIDirector.DataFlow
{
    /// <summary>
    /// Handler for plant file name changed event
    /// </summary>
    /// <param name="fileName">new plant file name</param>
    internal delegate void PlantFileNameChangedEventHandler(string fileName);
    /// <summary>
    /// Handler for project file name changed event
    /// </summary>
    /// <param name="fileName">new project file name</param>
    /// <param name="guid">project guid</param>
    internal delegate void ProjectFileNameChangedEventHandler(string fileName, Guid guid);
    /// <summary>
    /// Handler for working folder changed event
    /// </summary>
    /// <param name="newWorkingFolder">new working folder</param>
    internal delegate void WorkingFolderChangedEventHandler(string newWorkingFolder);
    /// <summary>
    /// Handler for project file status changed
    /// </summary>
    /// <param name="projectStatus">new status</param>
    /// <param name="guid">project guid</param>
    internal delegate void ProjectFileStatusChangedEventHandler(ProjectStatus projectStatus, Guid guid);
    /// <summary>
    /// Handler for plant file status changed
    /// </summary>
    /// <param name="projectStatus">new status</param>
    internal delegate void PlantFileStatusChangedEventHandler(ProjectStatus projectStatus);
    /// <summary>
    /// Handler for device service pack missing
    /// </summary>
    /// <param name="deviceType">device type with missing service pack</param>
    internal delegate void DeviceServicePackMissingEventHandler(string deviceType);
    /// <summary>
    /// Handler for devices list is changed
    /// </summary>
    /// <param name="devices">list of plant devices</param>
    internal delegate void DevicesListChangedEvent(List<PlantDevice> devices);

#region SettingsController event handlers
    /// <summary>
    /// Handler for the XML of a project is modified
    /// </summary>
    /// <param name="guid">project guid</param>
    /// <param name="projectXml">the new XML</param>
    internal delegate void ProjectXmlModifiedHandler(Guid guid, XmlDocument projectXml);


#endregion

#region MessageController event handlers
    /// <summary>
    /// Handler for the parameter of a device is modified by Protocol.
    /// </summary>
    /// <param name="guid">project guid</param>
    /// <param name="propertyValue">the new value</param>
    internal delegate void PropertyModifiedHandler(Guid guid, string propertyValue);
#endregion
}
