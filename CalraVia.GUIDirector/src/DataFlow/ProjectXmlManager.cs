/*
 * Keeps a private copy of a device project's XML and reads or writes single values in it at XPath
 * locations supplied by DeviceAttributes. SetProjectXml must run first: it installs the copy,
 * pushes the time zone into AppAttributes, and raises ProjectXmlModified and, when a name is
 * found, ProjectNameModified. Setters change node text only when the target node exists;
 * SetProjectName and SetTimeZone then raise ProjectXmlModified, while SetDeviceLanguage raises
 * nothing. Both events carry Guid.Empty as their id.
 */
using System;
using System.Xml;

using CalraVia.Core.Utils;


namespace CalraVia.GUIDirector.DataFlow
{
	internal class ProjectXmlManager
	{
		#region constants

		/// <summary>
		/// Returned by GetTimeZone when the project has no time zone node.
		/// </summary>
		private const string	defaultTimeZone							= "001";

		#endregion constants

		#region vars

		private XmlDocument				_projectXml;
		private XmlDocument				_tmpDoc;
		/// <summary>
		/// Supplies the XPath strings for every value this class reads or writes.
		/// </summary>
		private readonly DeviceAttributes _deviceAttributes;

		#endregion vars

		#region events

		internal event ProjectXmlModifiedHandler		ProjectXmlModified;
		internal event PropertyModifiedHandler			ProjectNameModified;

		#endregion events

		#region methods

		internal ProjectXmlManager(DeviceAttributes deviceAttributes)
		{
			_deviceAttributes = deviceAttributes;
		}

		#region deviceLang

		internal string GetDeviceLanguage()
		{
			// Reads _projectXml directly, so SetProjectXml must already have run; returns null
			// when the language node is absent.
			XmlNode node = _projectXml.SelectSingleNode(_deviceAttributes.DeviceLangPath);
			if (node != null)
				return node.InnerText;
			return null;
		}

		internal void SetDeviceLanguage(string deviceLanguage)
		{
			// Does nothing and raises no event when the node is absent.
			if (_projectXml.SelectSingleNode(_deviceAttributes.DeviceLangPath) != null)
				_projectXml.SelectSingleNode(_deviceAttributes.DeviceLangPath).InnerText = deviceLanguage;
		}

		#endregion deviceLang

		#region project xml

		internal XmlDocument GetProjectXml()
		{
			return _projectXml;
		}

		internal void SetProjectXml(XmlDocument source)
		{
			// Copies through InnerXml, so later edits here and in the caller's document do not
			// affect each other. The global time zone is set before the events fire, so handlers
			// already see the new value.
			_projectXml = new XmlDocument();
			_projectXml.LoadXml(source.InnerXml);

			AppAttributes.TimeZone = GetTimeZone();
			RaiseProjectXmlModified();

			string projectName;
			if (GetProjectName(out projectName))
				RaiseProjectNameModified(projectName);
		}

		#endregion project xml

		#region projectName

		internal bool GetProjectName(out string projectName)
		{
			return GetValueFromProject(_deviceAttributes.ProjectNamePath, out projectName);
		}

		internal string GetProjectNameOrDefault()
		{
			// Falls back to SoftwareFriendlyName, then to an empty string, only when the name node
			// is missing; a node that exists but is empty returns its empty text.
			string projectName;
			
			if (!GetProjectName(out projectName))
			{
				if (!string.IsNullOrEmpty(AppAttributes.SoftwareFriendlyName))
					return AppAttributes.SoftwareFriendlyName;

				return string.Empty;
			}

			return projectName;
		}

		internal bool SetProjectName(string projectName)
		{
			// Returns false without events when the node is absent, and a null name becomes an
			// empty string. ProjectNameModified is raised before ProjectXmlModified.
			if (_projectXml.SelectSingleNode(_deviceAttributes.ProjectNamePath) == null)
				return false;

			if (projectName == null)
				projectName = string.Empty;

			_projectXml.SelectSingleNode(_deviceAttributes.ProjectNamePath).InnerText = projectName;

			RaiseProjectNameModified(projectName);
			RaiseProjectXmlModified();

			return true;
		}

		#endregion projectName

		#region timeZone

		internal string GetTimeZone()
		{
			if (_projectXml.SelectSingleNode(_deviceAttributes.TimeZonePath) != null)
				return _projectXml.SelectSingleNode(_deviceAttributes.TimeZonePath).InnerText;
			return defaultTimeZone;
		}

		internal void SetTimeZone(string timeZone)
		{
			if (_projectXml.SelectSingleNode(_deviceAttributes.TimeZonePath) == null)
				return;

			_projectXml.SelectSingleNode(_deviceAttributes.TimeZonePath).InnerText = timeZone;
			RaiseProjectXmlModified();
		}

		#endregion timeZone

		#region deviceType

		internal static bool GetDeviceType(string deviceTypeXPath, XmlDocument projectXml, out string deviceType)
		{
			deviceType = null;
			// Static form usable on any document: returns false with a null deviceType when the
			// document, the XPath or the node is missing.
			if (projectXml == null || deviceTypeXPath == null || projectXml.SelectSingleNode(deviceTypeXPath) == null)
				return false;

			deviceType = projectXml.SelectSingleNode(deviceTypeXPath).InnerText;
			return true;
		}

		internal bool GetDeviceType(out string deviceType)
		{
			return GetValueFromProject(_deviceAttributes.DeviceTypePath, out deviceType);
		}

		#endregion deviceType

		#region project validity

		internal void SetProjectValidity(bool validityStatus)
		{
			// Both validity methods pass the current document to BTUtil, so they depend on
			// SetProjectXml having run.
			BTUtil.SetProjectValidity(GetProjectXml(), validityStatus);
		}

		internal bool? GetProjectValidity()
		{
			return BTUtil.GetProjectValidity(GetProjectXml());
		}

		#endregion project validity

		#region PE, PI

		#region PE

		internal bool GetPEEnabled(out string PEEnabled)
		{
			// Each PE and PI getter returns false with null when its node is missing; before
			// SetProjectXml they also return false, because the static helper checks for a null
			// document.
			return GetValueFromProject(_deviceAttributes.PEEnabledPath, out PEEnabled);
		}

		internal bool GetPEBaseAddress(out string PEBaseAddress)
		{
			return GetValueFromProject(_deviceAttributes.PEBaseAddressPath, out PEBaseAddress);
		}

		internal bool GetPELowAddress(out string PELowAddress)
		{
			return GetValueFromProject(_deviceAttributes.PELowAddressPath, out PELowAddress);
		}

		internal bool GetPEHighAddress(out string PEHighAddress)
		{
			return GetValueFromProject(_deviceAttributes.PEHighAddressPath, out PEHighAddress);
		}
		#endregion PE

		#region PI

		internal bool GetPIEnabled(out string PIEnabled)
		{
			return GetValueFromProject(_deviceAttributes.PIEnabledPath, out PIEnabled);
		}

		internal bool GetPIBaseAddress(out string PIBaseAddress)
		{
			return GetValueFromProject(_deviceAttributes.PIBaseAddressPath, out PIBaseAddress);
		}

		internal bool GetPILowAddress(out string PILowAddress)
		{
			return GetValueFromProject(_deviceAttributes.PILowAddressPath, out PILowAddress);
		}

		internal bool GetPIHighAddress(out string PIHighAddress)
		{
			return GetValueFromProject(_deviceAttributes.PIHighAddressPath, out PIHighAddress);
		}

		#endregion PI

		#endregion PE, PI

		#region generics

		internal static bool GetValueFromProject(string valueXPath, XmlDocument projectXml, out string valueFromXml)
		{
			valueFromXml = null;
			// A null document, a null XPath or no matching node gives false and a null value;
			// otherwise the first match's InnerText is returned.
			if (projectXml == null || valueXPath == null || projectXml.SelectSingleNode(valueXPath) == null)
				return false;

			valueFromXml = projectXml.SelectSingleNode(valueXPath).InnerText;
			return true;
		}

		internal static bool SetValueToProject(string valueXPath, XmlDocument projectXml, string valueToXml)
		{
			// Rejects an empty XPath as well as a null one, overwrites only the first matching
			// node and raises no events, since it can work on any document.
			if (projectXml == null || string.IsNullOrEmpty(valueXPath) || projectXml.SelectSingleNode(valueXPath) == null)
				return false;

			projectXml.SelectSingleNode(valueXPath).InnerText = valueToXml;
			return true;
		}

		#endregion generics

		#region events

		private void RaiseProjectXmlModified()
		{
			if (this.ProjectXmlModified == null)
				return;

			this.ProjectXmlModified(Guid.Empty, _projectXml);
		}

		private void RaiseProjectNameModified(string projectName)
		{
			if (this.ProjectNameModified == null)
				return;

			this.ProjectNameModified(Guid.Empty, projectName);
		}

		#endregion events

		#region helpers

		private bool GetValueFromProject(string valueXPath, out string valueFromXml)
		{
			return GetValueFromProject(valueXPath, _projectXml, out valueFromXml);
		}

		#endregion helpers

		#endregion methods
	}
}
