/*
 * Drives an external COM scenario editor for one model parameter at a time, and picks one of two
 * editor libraries by brand. SetWorkingFolder, SetMHZFile and SetParameter set the state that
 * CreateEditorScenario reads. The scenario file path is built from the working folder and the
 * parameter's Dir, and gateway settings are added only when the MHZ file exists.
 * ShowEditorScenario and MakeCSV each create an editor, use it, and then release the COM object.
 * SetParameter, MakeCSV and Dispose report exceptions through LogExceptionRequired before
 * rethrowing them.
 */
using System;
using System.IO;

using CalraVia.Core;
using CalraVia.GUI.Plugins.Common.Reflection;
using CalraVia.Core.Utils;
using CalraVia.Core.Exceptions;
using CalraVia.GalviVex.Utility;
using CalraVia.GalviVex.Model;
using CalraVia.SdcComponent;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;
using VisualHint.SmartPropertyGrid;
using System.Windows.Forms;
using System.Runtime.CompilerServices;
using OEditor40;
using ODesigner40;


namespace CalraVia.GalviVex.Managers
{
	internal class EditorScenarioManager
	{
		#region Private constant

		/// <summary>
		/// GetEditorScenarioValue returns one of these two keys, depending on whether the scenario
		/// file exists.
		/// </summary>
		private const string configuredKey = "editorScenari.Configured";
		private const string notConfiguredKey = "editorScenari.NotConfigured";
		
		/// <summary>
		/// Passed unchanged to the editor's gateway settings, and only when the MHZ file exists.
		/// </summary>
		private const int	koGateway			= 61;
		private const int	goToBusIn			= 1;
		private const string parentExName		= "TIWEB";
		private const int	default61KOSysAddress	= -1;

		#endregion

		#region Private field

		private string _workingFolder;
		private string _mhzFile;
		private readonly string _applicationName;
		private readonly string _brand;
		/// <summary>
		/// Gateway system address handed to the editor. It is -1 after Reset61KoSysAddress and is
		/// replaced only by a string that parses as an int.
		/// </summary>
		private int _61KOSysAddress;

		/// <summary>
		/// Parameter whose Dir and EditorScenario the editor uses. It must be set through
		/// SetParameter before a show or export.
		/// </summary>
		private CalraVia.GalviVex.Model.Parameter _parameter;

		/// <summary>
		/// Makes ShowEditorScenario return early while an editor is up. It is cleared once the
		/// editor returns or throws.
		/// </summary>
		private bool _isEditorScenarioRunning;

		/// <summary>
		/// One COM editor field per brand. CreateEditorScenario fills the field, and the matching
		/// Dispose method releases it and sets it to null.
		/// </summary>
		private OEditor40.Edit bt_scenEd;
		private ODesigner40.Edit lg_scenEd;

		#endregion

		#region Events

		/// <summary>
		/// The explicit accessors are marked Synchronized, so subscribing and unsubscribing lock on
		/// this instance. Raising an event reads the private delegate field directly.
		/// </summary>
		private EditorScenarioClosedEventHandler EditorScenarioClosed_private;
		internal event EditorScenarioClosedEventHandler EditorScenarioClosed
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { EditorScenarioClosed_private += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { EditorScenarioClosed_private -= value; }
		}

		private LogExceptionRequiredEventHandler LogExceptionRequired_private;
		internal event LogExceptionRequiredEventHandler LogExceptionRequired
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { LogExceptionRequired_private += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { LogExceptionRequired_private -= value; }
		}

		private LogRequiredEventHandler LogRequired_private;
		internal event LogRequiredEventHandler LogRequired
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { LogRequired_private += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { LogRequired_private -= value; }
		}

		#endregion

		#region External interface

		internal EditorScenarioManager(string workingFolder, string applicationName, string brand)
		{
			// The address starts at -1 and no editor is running. The MHZ file stays unset until
			// SetMHZFile is called.
			SetWorkingFolder(workingFolder);
			Reset61KoSysAddress();
			_isEditorScenarioRunning = false;
			_applicationName = applicationName;
			_brand = brand;
		}

		internal void SetWorkingFolder(string workingFolder)
		{
			_workingFolder = workingFolder;
		}

		internal void SetMHZFile(string mhzFile)
		{
			_mhzFile = mhzFile;
		}

		/// <summary>
		/// A null parameter, or one with the same Id as the current one, changes nothing. A
		/// different parameter replaces the current one and releases any existing editors, so the
		/// next show or export creates a fresh editor for it.
		/// </summary>
		internal void SetParameter(CalraVia.GalviVex.Model.Parameter parameter)
		{
			try
			{
				if (parameter == null)
					return;

				if ((_parameter != null) && (_parameter.Id.Equals(parameter.Id)))
					return;

				_parameter = parameter;

				Dispose();

			}
			catch (Exception ex)
			{
				LogException("[EditorScenarioManager][SetParameter]", ex);
				throw ex;
			}
		}

		private string GetEditorScenarioFolder	{ get	{ return Path.Combine(_workingFolder, _parameter.Dir); } }

		/// <summary>
		/// The scenario file is the working folder, then the parameter's Dir, then tiwebscript.osj;
		/// for example, folder "work" and Dir "scen1" give work\scen1\tiwebscript.osj.
		/// </summary>
		internal string GetFileToOpen	{ get	{ return Path.Combine(GetEditorScenarioFolder, "tiwebscript.osj"); } }

		/// <summary>
		/// A scenario counts as configured only when its file exists, and the check runs again on
		/// every read.
		/// </summary>
		internal bool IsEditorScenarioConfigured
		{
			get
			{
				return File.Exists(GetFileToOpen);
			}
		}

		internal string GetEditorScenarioValue
		{
			get
			{
				if (IsEditorScenarioConfigured == false)
					return notConfiguredKey;
				return configuredKey;
			}
		}

		/// <summary>
		/// Gateway mode is on only when the MHZ path names an existing file. An unset path gives
		/// false, because File.Exists returns false for null.
		/// </summary>
		private bool IsBabelFishBased()
		{
			return File.Exists(_mhzFile);
		}

		private string GetMHZPath()
		{
			if (IsBabelFishBased() == false)
				return null;

			return _mhzFile;
		}

		/// <summary>
		/// Returns at once if an editor is already running. Editors are created with Modal set, and
		/// once Show returns, the closed event is raised with the current parameter and the COM
		/// object is released.
		/// </summary>
		internal void ShowEditorScenario()
		{
			try
			{
				if (_isEditorScenarioRunning == true)
					return;

				CreateEditorScenario();

				_isEditorScenarioRunning = true;

				if (BrandHelper.IsBrandCalraVia(_brand))
				{
					bt_scenEd.Reset();
					bt_scenEd.Show();

					_isEditorScenarioRunning = false;

					if (EditorScenarioClosed_private != null)
						EditorScenarioClosed_private(_parameter);

					DisposeBTScenEd();
				}
				else if (BrandHelper.IsBrandCalberix(_brand))
				{
					lg_scenEd.Reset();
					lg_scenEd.Show();

					_isEditorScenarioRunning = false;

					if (EditorScenarioClosed_private != null)
						EditorScenarioClosed_private(_parameter);

					DisposeLGScenEd();
				}
			}
			catch (Exception ex)
			{
				// The running flag is cleared on failure so that a later call can try again. A
				// BTException passes through; any other error becomes a BTException with a
				// localized message.
				_isEditorScenarioRunning = false;
				if (ex is BTException)
					throw ex;
				else
					throw new BTException(Localize.GetString("err.UnableInitEditorScenario"));
			}
		}


		/// <summary>
		/// Builds a new editor from the current parameter and overwrites the field for the brand.
		/// The project title joins the application name and the scenario's project name; for
		/// example, "App" and "Main" give "App - Main". The language is sent as an upper-case ISO
		/// code. Gateway settings, and EnabledBabelfish set to true, are applied only when the MHZ
		/// file exists.
		/// </summary>
		private void CreateEditorScenario()
		{
			CalraVia.GalviVex.Model.EditorScenarioInfo editorScenario = _parameter.EditorScenario;

			bool textId = GalviVexUtility.TextId;
			string parentXML = GetFileToOpen;
			string parentLang = SDCCommonUtils.ConvertLangIso(GalviVexUtility.LangCode).ToUpper();
			string projectName = string.Format("{0} - {1}", _applicationName, editorScenario.ProjectName);

			if (BrandHelper.IsBrandCalraVia(_brand))
			{
				bt_scenEd					= new OEditor40.EditClass();
				bt_scenEd.FileToOpen		= parentXML;
				bt_scenEd.ParentEXEname		= parentExName;
				bt_scenEd.TEXTID			= textId;
				bt_scenEd.ParentLang		= parentLang;
				bt_scenEd.Modal				= true;
				bt_scenEd.ProjectName		= projectName;

				bool enabledBabelfish		= false;
				if (IsBabelFishBased() == true)
				{
					int sysAddressGateway	= _61KOSysAddress;
					string mhzProjectFile	= GetMHZPath();

					bt_scenEd.GotoBusIN			= goToBusIn;
					bt_scenEd.MHZProjectFile	= mhzProjectFile;
					bt_scenEd.KOGateway			= koGateway;
					bt_scenEd.SysAddressGateway	= sysAddressGateway;

					enabledBabelfish			= true;
				}

				bt_scenEd.EnabledBabelfish	= enabledBabelfish;
			}
			else if (BrandHelper.IsBrandCalberix(_brand))
			{
				lg_scenEd					= new ODesigner40.EditClass();
				lg_scenEd.FileToOpen		= parentXML;
				lg_scenEd.ParentEXEname		= parentExName;
				lg_scenEd.TEXTID			= textId;
				lg_scenEd.ParentLang		= parentLang;
				lg_scenEd.Modal				= true;
				lg_scenEd.ProjectName		= projectName;

				bool enabledBabelfish		= false;
				if (IsBabelFishBased() == true)
				{
					int sysAddressGateway	= _61KOSysAddress;
					string mhzProjectFile	= GetMHZPath();

					lg_scenEd.GotoBusIN			= goToBusIn;
					lg_scenEd.MHZProjectFile	= mhzProjectFile;
					lg_scenEd.KOGateway			= koGateway;
					lg_scenEd.SysAddressGateway	= sysAddressGateway;

					enabledBabelfish			= true;
				}

				lg_scenEd.EnabledBabelfish = enabledBabelfish;
			}
		}


		/// <summary>
		/// The user picks the target file first, and cancelling returns before any editor is
		/// created. The editor then converts the scenario file into the chosen CSV, and its return
		/// code selects the message and icon shown.
		/// </summary>
		internal void MakeCSV(string defaultPath)
		{
			try
			{
				string outputFileCSV;
				SaveFileDialog saveFileDlg	= new SaveFileDialog();
				saveFileDlg.InitialDirectory= defaultPath;

				string csvExportFilter		= Localize.GetString("editorScenari.csvExport.fileFilter");
				// A lookup result that starts with NOSTRING is treated as missing, and a plain CSV
				// filter is used instead.
				if (csvExportFilter.StartsWith("NOSTRING"))
					csvExportFilter			= "(*.csv)|*.csv";
				saveFileDlg.Filter			= csvExportFilter;

				switch (saveFileDlg.ShowDialog())
				{
					case DialogResult.OK:
					{
						outputFileCSV = saveFileDlg.FileName;
						break;
					}
					default:
					{
						return;
					}
				}

				CreateEditorScenario();

				string osjFile				= GetFileToOpen;

				int result = -1;

				if (BrandHelper.IsBrandCalraVia(_brand))
				{
					// MAKECSV takes both paths by reference, so the locals are passed.
					result = bt_scenEd.MAKECSV(ref osjFile, ref outputFileCSV);
				}
				else if (BrandHelper.IsBrandCalberix(_brand))
				{
					result = lg_scenEd.MAKECSV(ref osjFile, ref outputFileCSV);
				}

				// The message starts as the generic failure with an error icon. Only NoError
				// switches it to success; the collection codes choose more specific failure text,
				// and ErrorExportFile or any unlisted code keeps the generic text.
				string caption				= Localize.GetString("editorScenari.csvExport.caption");
				string resultStr			= Localize.GetString("editorScenari.csvExport.exportKO");
				MessageBoxIcon icon			= MessageBoxIcon.Error;

				switch (result)
				{
					case (int)MAKECVSERRORS.NoError:
					{
						resultStr			= Localize.GetString("editorScenari.csvExport.exportOk");
						icon				= MessageBoxIcon.Information;
						break;
					}

					case (int)MAKECVSERRORS.CollectionNotFound:
					{
						resultStr			= Localize.GetString("editorScenari.csvExport.exportKO.collectionNotFound");
						break;
					}

					case (int)MAKECVSERRORS.CollectionIncomplete:
					{
						resultStr			= Localize.GetString("editorScenari.csvExport.exportKO.collectionIncomplete");
						break;
					}

					case (int)MAKECVSERRORS.CollectionIncomplete_1:
					{
						resultStr			= Localize.GetString("editorScenari.csvExport.exportKO.collectionIncomplete");
						break;
					}

					case (int)MAKECVSERRORS.ErrorExportFile:
					{
						break;
					}
				}

				// The editor is released before the message box appears, so the COM object is not
				// held while the user reads the result.
				if (BrandHelper.IsBrandCalraVia(_brand))
				{
					DisposeBTScenEd();
				}
				else if (BrandHelper.IsBrandCalberix(_brand))
				{
					DisposeLGScenEd();
				}

				MessageBox.Show(null, resultStr, caption, MessageBoxButtons.OK, icon);
			}
			catch (Exception ex)
			{
				LogException("[EditorScenarioManager][MakeCSV]", ex);
				if (ex is BTException)
					throw ex;
				else
					throw new BTException(Localize.GetString("err.UnableInitEditorScenario"));
			}
		}

		internal void Dispose()
		{
			try
			{
				DisposeBTScenEd();
				DisposeLGScenEd();	
			}
			catch (Exception ex)
			{
				LogException("[EditorScenarioManager][Dispose]", ex);
				throw ex;
			}
		}

		/// <summary>
		/// ReleaseComObject is called only on real COM wrappers. The field is cleared either way,
		/// so the next create builds a new editor.
		/// </summary>
		private void DisposeLGScenEd()
		{
			if (lg_scenEd != null)
			{
				if (System.Runtime.InteropServices.Marshal.IsComObject(lg_scenEd))
					System.Runtime.InteropServices.Marshal.ReleaseComObject(lg_scenEd);
				lg_scenEd = null;
			}
		}

		private void DisposeBTScenEd()
		{
			if (bt_scenEd != null)
			{
				if (System.Runtime.InteropServices.Marshal.IsComObject(bt_scenEd))
					System.Runtime.InteropServices.Marshal.ReleaseComObject(bt_scenEd);
				bt_scenEd = null;
			}
		}

		/// <summary>
		/// Input that does not parse keeps the previous address; for example, "12" sets 12 while
		/// "abc" changes nothing.
		/// </summary>
		internal void Set61KoSysAddress(string sysAddress)
		{
			int sa;
			if (Int32.TryParse(sysAddress, out sa) == true)
				_61KOSysAddress = sa;
		}

		internal void Reset61KoSysAddress()
		{
			_61KOSysAddress = -1;
		}

		#endregion

		private void Log(string message)
		{
			if (this.LogRequired_private != null)
			{
				this.LogRequired_private(this, message);
			}
		}

		/// <summary>
		/// Reaches LogExceptionRequired listeners only when some are attached; the callers then
		/// rethrow regardless.
		/// </summary>
		private void LogException(string sourceDescription, Exception ex)
		{
			if (this.LogExceptionRequired_private != null)
			{
				this.LogExceptionRequired_private(this, sourceDescription, ex);
			}
		}

	}
}
