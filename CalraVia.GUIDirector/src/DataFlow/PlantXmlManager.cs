/*
 * Holds a plant's device list in memory and converts it to and from an XML document whose plant
 * root has one device child per device, each with a fixed set of named text elements.
 * CreatePlantXml and ParseSingleDevice use the same element names, so a saved document reads back
 * into the same fields. SetDevices and the clearing step raise DevicesListChanged with the live
 * list, while the one-argument AddDevice, RemoveDevice and UpdateDevice raise nothing. Dispose
 * drops the list, after which GetDevices returns null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

using CalraVia.Core.Utils;


namespace CalraVia.GUIDirector.DataFlow
{
	internal class PlantXmlManager
	{
		#region constants

		private const string	plantTag						= "plant";

		private const string	deviceTag						= "device";

		#endregion constants

		#region vars

		private List<PlantDevice>		_devices;
		/// <summary>
		/// Default file location used by the parameterless SavePlant and ReadPlant overloads.
		/// </summary>
		private readonly string			_plantXmlFullPath;

		#endregion vars

		#region events

		internal event DevicesListChangedEvent DevicesListChanged;

		#endregion events

		#region methods

		#region constructor

		internal PlantXmlManager(string plantXmlFullPath)
		{
			_plantXmlFullPath = plantXmlFullPath;
			// Starts with an empty list; the event raised here reaches only handlers attached
			// during construction, which is none.
			SafeClearDevices();
		}

		#endregion constructor

		internal XmlDocument GetPlantXml()
		{
			// Builds a new document on each call, so editing the returned document does not change
			// the device list.
			return CreatePlantXml();
		}

		internal void SavePlant()
		{
			SavePlant(_plantXmlFullPath);
		}

		internal void SavePlant(string fileName)
		{
			CreatePlantXml().Save(fileName);
		}

		internal XmlDocument CreatePlantXml()
		{
			XmlDocument plantXml = new XmlDocument();
			
			// With plantTag "plant" this yields the empty root <plant></plant>; device nodes are
			// then appended in list order.
			string sRoot = string.Format("<{0}></{0}>", plantTag);
			plantXml.LoadXml(sRoot);


			foreach (PlantDevice plantDevice in GetDevices())
				plantXml.DocumentElement.AppendChild(CreateSingleDeviceNode(plantXml, plantDevice));

			return plantXml;
		}

		/// <summary>
		/// Parses every device element directly under a plant root, so a document with another root
		/// yields an empty list. Setting XmlResolver to null stops Load from fetching external DTDs
		/// or entities the file refers to. The file is deleted only after parsing finished without
		/// an exception.
		/// </summary>
		internal List<PlantDevice> ReadPlant(string plantFileName, bool removePlantXmlFile)
		{
			List<PlantDevice> devices = new List<PlantDevice>();

			XmlDocument plantXml = new XmlDocument();
			plantXml.XmlResolver = null;
			plantXml.Load(plantFileName);

			XmlNodeList nodeList = plantXml.SelectNodes(string.Format("{0}/{1}", plantTag, deviceTag));
			if (nodeList == null)
				return devices;

			foreach (XmlNode node in nodeList)
				devices.Add(ParseSingleDevice(node));

			if (removePlantXmlFile)
				BTUtil.SafeDeleteFile(plantFileName);

			return devices;
		}

		/// <summary>
		/// Clears the list, raising one event, then adds each device with the event on. Three
		/// distinct devices therefore raise four notifications, the last carrying the full list. A
		/// device equal to one already added is skipped.
		/// </summary>
		internal void SetDevices(List<PlantDevice> devices)
		{
			SafeClearDevices();

			foreach (PlantDevice device in devices)
				AddDevice(device, true);
		}

		internal List<PlantDevice> GetDevices()
		{
			// Live list; callers that modify it directly bypass the events.
			return _devices;
		}

		internal List<PlantDevice> ReadPlant(bool removePlantXmlFile)
		{
			return ReadPlant(_plantXmlFullPath, removePlantXmlFile);
		}

		internal void AddDevice(PlantDevice pdevice)
		{
			AddDevice(pdevice, false);
		}

		internal void AddDevice(PlantDevice pdevice, bool raiseDevicesListChangedEvent)
		{
			// Contains uses PlantDevice equality, so a device equal to one already listed is
			// ignored without notice.
			if (GetDevices().Contains(pdevice))
				return;

			_devices.Add(pdevice);

			if (raiseDevicesListChangedEvent)
				RaiseDevicesListChangedEvent();
		}

		internal void RemoveDevice(PlantDevice pdevice)
		{
			if (!_devices.Contains(pdevice))
				return;

			_devices.Remove(pdevice);
		}

		internal void RemoveDevice(Guid guid)
		{
			// Builds a probe carrying only the Guid and relies on PlantDevice equality to find the
			// listed device; no event is raised.
			RemoveDevice(new PlantDevice() { Guid = guid });
		}

		internal void UpdateDevice(PlantDevice plantDevice)
		{
			// Acts only if Contains finds an equal device. The first entry with the same Guid is
			// then updated in place through CopyAllButGuid, so anyone holding that entry sees the
			// new values.
			if (_devices.Contains(plantDevice))
			{
				PlantDevice pd = _devices.First(pd0 => pd0.Guid == plantDevice.Guid);
				pd.CopyAllButGuid(plantDevice);
			}
		}

		#endregion methods

		internal void Dispose()
		{
			// Clears and drops the list without raising DevicesListChanged; afterwards GetDevices
			// returns null.
			if (_devices == null)
				return;

			_devices.Clear();
			_devices = null;
		}

		/// <summary>
		/// Every element is optional, and a missing one leaves that property at its default. A guid
		/// element whose text is not a valid Guid makes the Guid constructor throw, which OpenPlant
		/// turns into its corrupted-plant error.
		/// </summary>
		private PlantDevice ParseSingleDevice(XmlNode deviceNode)
		{
			PlantDevice plantDevice = new PlantDevice();

			XmlNode node = deviceNode.SelectSingleNode("guid");
			if (node != null)
				plantDevice.Guid = new Guid(node.InnerText);

			node = deviceNode.SelectSingleNode("id");
			if (node != null)
				plantDevice.DeviceId = node.InnerText;

			node = deviceNode.SelectSingleNode("deviceType");
			if (node != null)
				plantDevice.DeviceType = node.InnerText;

			node = deviceNode.SelectSingleNode("projectName");
			if (node != null)
				plantDevice.ProjectName = node.InnerText;

			node = deviceNode.SelectSingleNode("macAddress");
			if (node != null)
				plantDevice.MacAddress = node.InnerText;

			node = deviceNode.SelectSingleNode("passwordOpen");
			if (node != null)
				plantDevice.PasswordOpen = node.InnerText;

			node = deviceNode.SelectSingleNode("servicePack");
			if (node != null)
				plantDevice.ServicePack = node.InnerText;

			node = deviceNode.SelectSingleNode("PEEnabledTag");
			if (node != null)
				plantDevice.PEEnabled = node.InnerText;

			node = deviceNode.SelectSingleNode("PEBaseAddressTag");
			if (node != null)
				plantDevice.PEBaseAddress = node.InnerText;

			node = deviceNode.SelectSingleNode("PELowAddressTag");
			if (node != null)
				plantDevice.PELowAddress = node.InnerText;

			node = deviceNode.SelectSingleNode("PEHighAddressTag");
			if (node != null)
				plantDevice.PEHighAddress = node.InnerText;

			node = deviceNode.SelectSingleNode("PIEnabledTag");
			if (node != null)
				plantDevice.PIEnabled = node.InnerText;

			node = deviceNode.SelectSingleNode("PIBaseAddressTag");
			if (node != null)
				plantDevice.PIBaseAddress = node.InnerText;

			node = deviceNode.SelectSingleNode("PILowAddressTag");
			if (node != null)
				plantDevice.PILowAddress = node.InnerText;

			node = deviceNode.SelectSingleNode("PIHighAddressTag");
			if (node != null)
				plantDevice.PIHighAddress = node.InnerText;

			return plantDevice;
		}

		/// <summary>
		/// Writes all fifteen elements for every device, including empty ones. The reader selects
		/// elements by name, so their order here does not matter for reading back. The single
		/// variable guidNode holds each element in turn.
		/// </summary>
		private XmlNode CreateSingleDeviceNode(XmlDocument doc, PlantDevice plantDevice)
		{
			XmlNode deviceNode = doc.CreateElement(deviceTag);

			XmlNode guidNode = doc.CreateElement("guid");
			guidNode.InnerText = plantDevice.Guid.ToString();
			deviceNode.AppendChild(guidNode);

			guidNode = doc.CreateElement("id");
			guidNode.InnerText = plantDevice.DeviceId;
			deviceNode.AppendChild(guidNode);

			guidNode = doc.CreateElement("deviceType");
			guidNode.InnerText = plantDevice.DeviceType;
			deviceNode.AppendChild(guidNode);

			guidNode = doc.CreateElement("projectName");
			guidNode.InnerText = plantDevice.ProjectName;
			deviceNode.AppendChild(guidNode);

			guidNode = doc.CreateElement("macAddress");
			guidNode.InnerText = plantDevice.MacAddress;
			deviceNode.AppendChild(guidNode);

			guidNode = doc.CreateElement("passwordOpen");
			guidNode.InnerText = plantDevice.PasswordOpen;
			deviceNode.AppendChild(guidNode);

			guidNode = doc.CreateElement("servicePack");
			guidNode.InnerText = plantDevice.ServicePack;
			deviceNode.AppendChild(guidNode);

			guidNode = doc.CreateElement("PEEnabledTag");
			guidNode.InnerText = plantDevice.PEEnabled;
			deviceNode.AppendChild(guidNode);

			guidNode = doc.CreateElement("PEBaseAddressTag");
			guidNode.InnerText = plantDevice.PEBaseAddress;
			deviceNode.AppendChild(guidNode);

			guidNode = doc.CreateElement("PELowAddressTag");
			guidNode.InnerText = plantDevice.PELowAddress;
			deviceNode.AppendChild(guidNode);

			guidNode = doc.CreateElement("PEHighAddressTag");
			guidNode.InnerText = plantDevice.PEHighAddress;
			deviceNode.AppendChild(guidNode);

			guidNode = doc.CreateElement("PIEnabledTag");
			guidNode.InnerText = plantDevice.PIEnabled;
			deviceNode.AppendChild(guidNode);

			guidNode = doc.CreateElement("PIBaseAddressTag");
			guidNode.InnerText = plantDevice.PIBaseAddress;
			deviceNode.AppendChild(guidNode);

			guidNode = doc.CreateElement("PILowAddressTag");
			guidNode.InnerText = plantDevice.PILowAddress;
			deviceNode.AppendChild(guidNode);

			guidNode = doc.CreateElement("PIHighAddressTag");
			guidNode.InnerText = plantDevice.PIHighAddress;
			deviceNode.AppendChild(guidNode);

			return deviceNode;
		}

		private void SafeClearDevices()
		{
			// Reuses the existing list object when there is one, so anyone holding a reference
			// from GetDevices sees it emptied.
			if (_devices == null)
				_devices = new List<PlantDevice>();
			else
				_devices.Clear();

			RaiseDevicesListChangedEvent();
		}

		private void RaiseDevicesListChangedEvent()
		{
			if (this.DevicesListChanged == null)
				return;

			// Passes the live list, not a snapshot.
			this.DevicesListChanged(_devices);
		}
	}
}
