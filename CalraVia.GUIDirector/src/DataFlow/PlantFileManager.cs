/*
 * Tracks the plant file currently open in the editor: its path on disk, its saved, not-saved or
 * modified status, and the device list held by a PlantXmlManager. Saving writes plant.xml plus one
 * folder per device Guid into a temporary folder and zips that folder into the plant file. Opening
 * unzips into a folder the caller supplies, checks that plant.xml and every device folder exist,
 * and returns the devices. Each name or status change is pushed out through PlantFileNameChanged
 * and PlantFileStatusChanged, and list changes from the inner manager are forwarded as
 * DevicesListChanged.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.IO;
using System.Windows.Forms;

using CalraVia.Core.Utils;
using CalraVia.Core.Exceptions;

using CalraVia.GUIMasterCommon;

using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Managers;


namespace CalraVia.GUIDirector.DataFlow
{
	internal class PlantFileManager
	{
		#region vars

		private PlantXmlManager				_plantXmlManager;
		/// <summary>
		/// Bit flags: Saved or NotSaved, possibly combined with Modified. SetSaved and SetNotSaved
		/// assign the field whole, while the Modified bit is ORed in or masked out.
		/// </summary>
		private ProjectStatus				_plantStatus;
		/// <summary>
		/// Full path of the last saved or opened plant, or the localized not-saved text after
		/// ResetFileName; it is a real path only while IsSaved is true.
		/// </summary>
		private string						_fileName;

		#endregion vars

		#region events

		internal event EventHandler						PlantSaving;
		internal event EventHandler						PlantSaved;
		internal event PlantFileStatusChangedEventHandler	PlantFileStatusChanged;
		internal event PlantFileNameChangedEventHandler		PlantFileNameChanged;
		internal event DevicesListChangedEvent				DevicesListChanged;
		internal event DeviceServicePackMissingEventHandler DeviceServicePackMissing;

		#endregion events

		#region methods

		#region constructor

		internal PlantFileManager(string plantXmlFullPath)
		{
			// The inner manager raises its first empty-list event inside its own constructor,
			// before the handler is hooked here, so subscribers only see later changes.
			_plantXmlManager = new PlantXmlManager(plantXmlFullPath);
			AssignPlantXmlManagerEvents();
		}

		#endregion constructor

		#region save/open/new plant

		/// <summary>
		/// Returns true only when the plant was written. Cancel or No on the confirmation sets the
		/// matching out flag and returns false, and cancelling the file dialog sets
		/// dialogResponseIsCancel. An exception while writing is swallowed and also returns false,
		/// with both flags left false.
		/// </summary>
		internal bool SavePlant(string projectName, Control sender, bool isConfirmAsked, bool isSaveAs, out bool dialogResponseIsCancel, out bool dialogResponseIsNo, Dictionary<Guid, DeviceDataFlowHelper> dictGuidDataFlow)
		{
			dialogResponseIsCancel = false;
			dialogResponseIsNo = false;

			try
			{
				if (sender != null)
					sender.Cursor = Cursors.WaitCursor;

				// A saved plant reuses its current path; an unsaved one offers the project name as
				// the suggested name in the dialog.
				string fileName = (IsSaved() ? _fileName : projectName);

				if (isConfirmAsked)
				{
					string askString = (IsSaved() ? string.Format("\"{0}\"", Path.GetFileName(_fileName)) : projectName);

					DialogResult response = MessageBox.Show(Localize.GetString("confirmMessage", askString), AppAttributes.SoftwareFriendlyName.Replace('_', ' '), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning);
					// Yes falls through to saving; only Cancel and No stop here.
					switch (response)
					{
						case DialogResult.Cancel:
							dialogResponseIsCancel = true;
							return false;

						case DialogResult.No:
							dialogResponseIsNo = true;
							return false;
					}
				}

				// Example: a plant opened from disk and then edited is Saved|Modified, so IsSaved
				// is true and a plain save writes straight to _fileName with no dialog; Save As
				// always shows the dialog.
				if (!IsSaved() || isSaveAs)
				{
					string plantFullPath = DialogsManager.SavePlant(fileName, out dialogResponseIsCancel);
					if (dialogResponseIsCancel)
						return false;

					fileName = plantFullPath;
				}

				// PlantSaving fires before anything is written; PlantSaved fires only after the
				// archive was created without an exception.
				if (PlantSaving != null)
					PlantSaving(this, null);
				
				SavePlant(fileName, dictGuidDataFlow);
				
				if (PlantSaved != null)
					PlantSaved(this, null);

				// Name and status change only after a successful write, so a failed save keeps the
				// previous file name and the Modified flag.
				SetFileName(fileName);
				SetSavedPlantStatus();
				return true;
			}
			catch
			{
				return false;
			}
			finally
			{
				// Runs on every exit, including the early returns after a refused dialog, so the
				// wait cursor never stays on.
				if (sender != null)
					sender.Cursor = Cursors.Default;
			}
		}

		/// <summary>
		/// Builds the archive in a fresh temp folder: plant.xml from the current device list, then
		/// one subfolder per dictionary key, named by the Guid's string form, into which each
		/// helper exports its variable extras. The temp folder is deleted whether or not zipping
		/// succeeded, and exceptions go up to the public SavePlant.
		/// </summary>
		private void SavePlant(string plantFileName, Dictionary<Guid, DeviceDataFlowHelper> dictGuidDataFlow)
		{
			string tmpFolderName = AppFolderManager.CreateMyTempFolderName();

			try
			{
				BTUtil.CreateFolder(tmpFolderName);

				// create plant.xml
				_plantXmlManager.SavePlant(Path.Combine(tmpFolderName, "plant.xml"));

				// create guid folders
				foreach (KeyValuePair<Guid, DeviceDataFlowHelper> pair in dictGuidDataFlow)
				{
					string deviceFolderName = Path.Combine(tmpFolderName, pair.Key.ToString());
					BTUtil.CreateFolder(deviceFolderName);
					pair.Value.ExportVariableExtras(deviceFolderName);
				}

				// Zips everything in the temp folder into the target path with the same fixed
				// archive password that OpenPlant uses to extract it.
				BTUtil.Zip(plantFileName, "PLANT_ARCHIVE_PASSWORD", tmpFolderName, "*.*");
			}
			finally
			{
				BTUtil.SafeDeleteDirectory(tmpFolderName);
			}
		}

		/// <summary>
		/// Shows the open dialog first; cancelling returns false with an empty device list and no
		/// state changed. The devices read from the extracted plant.xml are handed back through the
		/// out list and are not stored in the inner manager here. Failures after the dialog surface
		/// as BTException: those thrown by validation pass through, and anything else becomes the
		/// localized corrupted-plant error naming the file.
		/// </summary>
		internal bool OpenPlant(string projectName, Control sender, string extractFolder, out bool dialogResponseIsCancel, out bool dialogResponseIsNo, out List<PlantDevice> devices)
		{
			devices = new List<PlantDevice>();

			dialogResponseIsCancel = false;
			dialogResponseIsNo = false;
			
			string fileName = null;
			string plantFullPath = DialogsManager.OpenPlant(out dialogResponseIsCancel);
			if (dialogResponseIsCancel)
				return false;

			fileName = plantFullPath;

			Hashtable nonDeployableServicePackDevices = null;

			try
			{
				BTUtil.CreateFolder(extractFolder);
				BTUtil.UnzipAll(fileName, "PLANT_ARCHIVE_PASSWORD", extractFolder);

				devices = CheckPlantValidity(extractFolder, fileName);

				// Status becomes Saved before the service pack check, so a missing pack below
				// turns it into Saved|Modified.
				SetFileName(fileName);
				SetSavedPlantStatus();
				
				nonDeployableServicePackDevices = new Hashtable();
				// A device whose service pack path is set but missing on disk has that path
				// cleared. The warning fires once per DeviceId: two devices sharing the id "A"
				// with missing packs are both cleared, but DeviceServicePackMissing is raised only
				// once.
				foreach (PlantDevice device in devices)
				{
					if (string.IsNullOrEmpty(device.ServicePack))
						continue;
					if (File.Exists(device.ServicePack))
						continue;

					device.ServicePack = null;
					SetModifiedPlantStatus();

					if (!nonDeployableServicePackDevices.ContainsKey(device.DeviceId))
					{
						nonDeployableServicePackDevices.Add(device.DeviceId, device.DeviceId);
						if (this.DeviceServicePackMissing != null)
							this.DeviceServicePackMissing(device.DeviceType);
					}
				}
				nonDeployableServicePackDevices.Clear();

				return true;
			}
			catch (Exception ex)
			{
				if (ex is BTException)
					throw ex;
				else
					throw new BTException(string.Format(Localize.GetString("err.plantCorrupted"), fileName));
			}
		}

		/// <summary>
		/// Empties the device list, which makes the inner manager raise DevicesListChanged, then
		/// marks the plant NotSaved and shows the not-saved name, so the next SavePlant goes
		/// through the file dialog.
		/// </summary>
		internal void NewPlant()
		{
			SetDevices();
			SetNotSavedPlantStatus();
			ResetFileName();
		}

		/// <summary>
		/// Throws a localized BTException if plant.xml is absent or if any device listed in it has
		/// no folder named by its Guid. ReadPlant is told to delete plant.xml after parsing, so the
		/// extract folder keeps only the device folders.
		/// </summary>
		private List<PlantDevice> CheckPlantValidity(string plantFolder, string fileName)
		{
			// check for plant.xml file
			string plantXmlFileName = Path.Combine(plantFolder, "plant.xml");
			if (!File.Exists(plantXmlFileName))
				throw new BTException(string.Format(Localize.GetString("err.plantCorruptedNoPlantXml"), fileName, "plant.xml"));

			// check for guid folders
			List<PlantDevice> devices = _plantXmlManager.ReadPlant(Path.Combine(plantFolder, "plant.xml"), true);
			foreach (PlantDevice device in devices)
			{
				string guidFolder = Path.Combine(plantFolder, device.Guid.ToString());
				if (!Directory.Exists(guidFolder))
					throw new BTException(string.Format(Localize.GetString("err.plantCorruptedNoGuidFolder"), fileName, guidFolder));
			}

			return devices;
		}

		/// <summary>
		/// Replaces the inner list without touching the file status; PlantXmlManager.SetDevices
		/// raises the list events.
		/// </summary>
		internal void SetDevices(List<PlantDevice> devices)
		{
			_plantXmlManager.SetDevices(devices);
		}

		internal void SetDevices()
		{
			SetDevices(new List<PlantDevice>());
		}

		/// <summary>
		/// Returns the inner manager's live list, not a copy.
		/// </summary>
		internal List<PlantDevice> GetDevices()
		{
			return _plantXmlManager.GetDevices();
		}

		#endregion save/open/new plant

		internal void Dispose()
		{
			DisposePlantXmlManager();
		}

		#region plant file status management

		/// <summary>
		/// Tested as a bit flag, so a Saved plant stays IsSaved after SetModifiedPlantStatus.
		/// </summary>
		internal bool IsModified()
		{
			return ((_plantStatus & ProjectStatus.Modified) == ProjectStatus.Modified);
		}

		internal bool IsSaved()
		{
			return ((_plantStatus & ProjectStatus.Saved) == ProjectStatus.Saved);
		}

		/// <summary>
		/// Only a plant carrying the NotSaved flag gets the not-saved name back; a saved plant
		/// keeps its path.
		/// </summary>
		internal void ResetFileNameWithChecks()
		{
			if ((_plantStatus & ProjectStatus.NotSaved) == ProjectStatus.NotSaved)
				ResetFileName();
		}

		internal void SetFileName(string fileName)
		{
			_fileName = fileName;
			RaisePlantFileNameChanged();
		}

		internal void ResetFileName()
		{
			_fileName = Localize.GetString("plantNotSaved");
			RaisePlantFileNameChanged();
		}

		internal void SetNotSavedPlantStatus()
		{
			_plantStatus = ProjectStatus.NotSaved;
			RaisePlantFileStatusChanged();
		}

		internal void SetSavedPlantStatus()
		{
			// Assigns rather than ORs, which clears Modified as well as NotSaved.
			_plantStatus = ProjectStatus.Saved;
			RaisePlantFileStatusChanged();
		}

		internal void SetModifiedPlantStatus()
		{
			// ORs Modified onto the current Saved or NotSaved flag and notifies even if Modified
			// was already set.
			_plantStatus |= ProjectStatus.Modified;
			RaisePlantFileStatusChanged();
		}

		internal void ResetModifiedPlantStatus()
		{
			// Masks out only Modified; the Saved or NotSaved part stays.
			_plantStatus &= ~ProjectStatus.Modified;
			RaisePlantFileStatusChanged();
		}

		private void RaisePlantFileNameChanged()
		{
			if (this.PlantFileNameChanged != null)
				this.PlantFileNameChanged(_fileName);
		}

		private void RaisePlantFileStatusChanged()
		{
			if (this.PlantFileStatusChanged != null)
				this.PlantFileStatusChanged(_plantStatus);
		}

		internal void UpdateFileNameAndStatus()
		{
			// Re-sends the current name and status without changing either.
			RaisePlantFileNameChanged();
			RaisePlantFileStatusChanged();
		}

		#endregion plant file status management

		/// <summary>
		/// Unlike the inner manager, these three always mark the plant Modified, even when the
		/// inner call found nothing to change.
		/// </summary>
		internal void RemoveDevice(Guid guid)
		{
			_plantXmlManager.RemoveDevice(guid);
			SetModifiedPlantStatus();
		}

		internal void AddDevice(PlantDevice pdevice)
		{
			_plantXmlManager.AddDevice(pdevice);
			SetModifiedPlantStatus();
		}

		internal void UpdateDevice(PlantDevice plantDevice)
		{
			_plantXmlManager.UpdateDevice(plantDevice);
			SetModifiedPlantStatus();
		}

		internal XmlDocument GetPlantXml()
		{
			return _plantXmlManager.GetPlantXml();
		}

		#region PlantXmlManager

		private void DisposePlantXmlManager()
		{
			// The null check makes repeated Dispose calls no-ops.
			if (_plantXmlManager == null)
				return;

			UnassignPlantXmlManagerEvents();
			_plantXmlManager.Dispose();
			_plantXmlManager = null;
		}

		#region assign/unassign events

		private void AssignPlantXmlManagerEvents()
		{
			if (_plantXmlManager == null)
				return;

			_plantXmlManager.DevicesListChanged += new DevicesListChangedEvent(_plantXmlManager_DevicesListChanged);
		}

		private void UnassignPlantXmlManagerEvents()
		{
			if (_plantXmlManager == null)
				return;

			// Removing with a new delegate instance works because delegate equality compares
			// target and method.
			_plantXmlManager.DevicesListChanged -= new DevicesListChangedEvent(_plantXmlManager_DevicesListChanged);
		}

		#endregion assign/unassign events

		#endregion PlantXmlManager

		#endregion methods

		#region events

		private void _plantXmlManager_DevicesListChanged(List<PlantDevice> devices)
		{
			if (this.DevicesListChanged == null)
				return;

			this.DevicesListChanged(devices);
		}

		#endregion events
	}
}
