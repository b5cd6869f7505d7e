/*
 * Turns the application parameter XML into the program's startup state: name, version, brand,
 * folders, visual mode, menu flags and a per-device table of DeviceAttributes with protocol
 * settings. InitAppAttributes extracts the XML from AppParams.dll into the temp folder, where
 * PropertyParser and LoadDevicesAttributes read it. GetAppAttributes builds a cached Hashtable,
 * fills the static AppAttributes and AppFolderManager, and finally parses each device node.
 * InitApplication then hooks the unhandled-exception and assembly-resolve events, builds the
 * culture tables from the cached attributes and applies ini defaults for language and logging. The
 * other helpers read small XML values with defaults and log file lists.
 */
namespace CalraVia.GUIDirector.Utilities
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Reflection;
    using System.Text;
    using System.Threading;
    using System.Windows.Forms;
    using System.Xml;

    using BabelFish.ReaderCore;

    using CalraVia.Core;
    using CalraVia.Core.Exceptions;
    using CalraVia.Core.FileManagement;
    using CalraVia.Core.Logging;
    using CalraVia.Core.ParametersManagement;
    using CalraVia.Core.Utils;
    using CalraVia.GUI.Template.v2;
    using CalraVia.GUIDirector.BabelFishDataImport;
    using CalraVia.GUIDirector.Protocol.ProtocolInfos;
    using CalraVia.GUIDirector.Protocol.ProtocolManagers;
    using CalraVia.GUIDirector.Localization;
    using CalraVia.GUIDirector.Managers;
    using CalraVia.GUIMasterCommon;
    using CalraVia.Protocol.ProtocolManager.Model;
    using CalraVia.Protocol.ProtocolManager.Parameters;
    using CalraVia.SVM.Model;
    using CalraVia.GUI.Plugins.Common;

    internal class GenericUtilities
    {
        #region [ Attributes ]

        /// <summary>
        /// Cultures in the order listed in appLanguages; filled by InitCultureList and indexed by
        /// name in _cultureHT.
        /// </summary>
        private static List<CultureInfo> _cultureList;
        internal static List<CultureInfo> CultureList
        {
            get { return _cultureList; }
        }

        /// <summary>
        /// Maps CultureInfo.Name, such as "it-IT", to the instance from CultureList; GetCulture and
        /// the right-to-left test in ReadIniFile read it.
        /// </summary>
        private static Hashtable _cultureHT;
        /// <summary>
        /// Cache for GetAppAttributes; while it is null every call rebuilds the table and repeats
        /// all side effects on AppAttributes.
        /// </summary>
        private static Hashtable _appAttributesHT;

        // XPATH NODES
        private const string sdcConfFileXPath = "appParams/guiMaster/sdc/xml";
        private const string svmConfFileXPath = "appParams/director/svm/xml";

        private const string guiMasterXPath = "appParams/guiMaster";
        private const string guiDirectorXPath = "appParams/director";

        // ATTRIBUTES NAMES
        private const string appParamsAttributes_manageProject = "manageProject";
        private const string appParamsAttributes_useLocalizer = "useLocalizer";
        private const string appParamsAttributes_useValidityManager = "useValidityManager";
        private const string appParamsAttributes_askUserOnClosing = "askUserWhenClosing";

        // OTHER CONST
        private const string changeDeviceAttributeName = "changedevice";

        private const string visualModeSdc = "sdc";
        private const string visualModePPManager = "ppmanager";
        private const string visualModeNothing = "nothing";

        private const string protocolModbus = "modbus";
        private const string protocolBTEsu = "btesu";
        private const string protocolPelsario = "pelsario";

        // EXTRAS
        private const string projectConst = "project";
        private const string uploadConst = "upload";
        private const string downloadConst = "download";
        private const string fwUpdateConst = "firmwareUpdate";
        private const string defaultConst = "default";

        private const bool mandatoryDefaultValue = false;
        private const bool confDependantDefaultValue = false;
        private const int actionDefaultValue = 0;

        private static BTThemeParser _themeParser;

        /// <summary>
        /// Parser obtained for the temp folder, the folder where InitAppAttributes writes
        /// appParams.xml, so it has data only after that extraction.
        /// </summary>
        public static XmlPropertiesFileParser PropertyParser
        {
            get { return XmlPropertiesFileParser.GetAppParamsParserInstance(Path.GetTempPath()); }
        }

        public static BTThemeParser ThemeParser
        {
            get
            {
                // Created on first access and shared with PluginManagerBase; the name and the
                // theme and log folders must already be known, so GetAppAttributes has to have run
                // before.
                if (_themeParser == null)
                {
                    _themeParser = BTThemeParser.CreateInstance(
                        AppAttributes.SoftwareFriendlyName, // threadSafeName
                        AppFolderManager.GetFolder(FolderTypes.ThemePath),// themeFileLocation
                        "theme.zip",                        // themeName
                        Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location),// defaultThemeLocation
                        AppFolderManager.GetFolder(FolderTypes.Logs), // themesVersionFileLocation
                        (short)LogManager.GetLogLevel(),    // themeLogLevel
                        LogComponentLevels.TEXTBOX);        // componentsLogLevel
                    PluginManagerBase.ThemeParser = _themeParser;
                }

                return _themeParser;
            }
        }
        #endregion

        #region [ Application init ]

        /// <summary>
        /// GetAppAttributes runs while building the culture list, and it fills the folders and name
        /// that ReadIniFile needs through ThemeParser, so the calls stay in this order.
        /// </summary>
        internal static void InitApplication()
        {
            AppDomain currentDomain = default(AppDomain);
            currentDomain = AppDomain.CurrentDomain;
            currentDomain.UnhandledException += new UnhandledExceptionEventHandler(currentDomain_UnhandledException);
            AppDomain currentDomain2 = default(AppDomain);
            currentDomain2 = AppDomain.CurrentDomain;
            currentDomain2.AssemblyResolve += new ResolveEventHandler(domain_AssemblyResolve);
            LogManager.CreateLogFile();
            InitCultureList(GetAppAttributes()["appLanguages"].ToString());
            InitCultureHT();
            ReadIniFile();
        }

        /// <summary>
        /// Shows one dialog holding the type, message, source, stack and target of the exception
        /// and of every nested inner exception.
        /// </summary>
        private static void currentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs args)
        {
            StringBuilder sb = new StringBuilder();
            Exception e = (Exception)args.ExceptionObject;
            sb.AppendLine(string.Format("ExceptionType: {0}", e.GetType().Name));
            sb.AppendLine(string.Format("HelpLine: {0}", e.HelpLink));
            sb.AppendLine(string.Format("Message: {0}", e.Message));
            sb.AppendLine(string.Format("Source: {0}", e.Source));
            sb.AppendLine(string.Format("StackTrace: {0}", e.StackTrace));
            sb.AppendLine(string.Format("TargetSite: {0}", e.TargetSite));

            string indent = "\t";
            Exception innerEx = e;
            // Each inner level is indented one tab deeper than the one before: the first inner
            // exception gets one tab, its own inner exception gets two.
            while (innerEx.InnerException != null)
            {
                innerEx = innerEx.InnerException;
                sb.AppendLine(indent + "****** Inner Exception ******");
                sb.AppendLine(string.Format(indent + "ExceptionType: {0}", innerEx.GetType().Name));
                sb.AppendLine(string.Format(indent + "HelpLine: {0}", innerEx.HelpLink));
                sb.AppendLine(string.Format(indent + "Message: {0}", innerEx.Message));
                sb.AppendLine(string.Format(indent + "Source: {0}", innerEx.Source));
                sb.AppendLine(string.Format(indent + "StackTrace: {0}", innerEx.StackTrace));
                sb.AppendLine(string.Format(indent + "TargetSite: {0}", innerEx.TargetSite));
                indent += "\t";
            }

            MessageBox.Show(null, string.Format("Message:\n\n{0}", sb), "Unhandled Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }

        /// <summary>
        /// Triggered when a non-Master dll cannot be resolved for lack of library or incorrect version
        /// </summary>
        private static Assembly domain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            LogManager.Log("[GenericUtilities][domain_AssemblyResolve] INITED1");
            // Looks in the folders listed under dependentModules, which GetAppAttributes adds to
            // DependentModulesLocation; before that the list holds only what was added so far.
            return BTUtil.ResolveAssembly(sender, args, AppAttributes.DependentModulesLocation);
        }

        internal static CultureInfo GetCulture(string name)
        {
            // Returns null for a name not in the table, since the Hashtable indexer gives null for
            // a missing key.
            return _cultureHT[name] as CultureInfo;
        }

        private static void InitCultureList(string cultures)
        {
            _cultureList = new List<CultureInfo>();
            // The list is comma-separated and underscores become dashes, so "en_GB,it_IT" yields
            // cultures en-GB and it-IT; an unknown culture name makes the CultureInfo constructor
            // throw.
            string[] cultList = cultures.Split(new char[] { ',' });
            foreach (string c in cultList)
            {
                CultureList.Add(new CultureInfo(c.Replace('_', '-')));
            }
        }

        private static void InitCultureHT()
        {
            try
            {
                _cultureHT = new Hashtable();
                foreach (CultureInfo info in CultureList)
                {
                    // Hashtable.Add throws when two entries share a Name, for example "en" listed
                    // twice; the catch then reports all names so the duplicate can be found.
                    _cultureHT.Add(info.Name, info);
                }
            }
            catch (Exception ex)
            {
                // check cultureInfo keys duplicated
                string dupkeys = string.Empty;
                foreach (CultureInfo info in CultureList)
                {
                    dupkeys += info.Name + " | ";
                }

                throw new Exception("Some cultureInfo keys duplicated:\n" + dupkeys, ex.InnerException);
            }
        }

        private static void ReadIniFile()
        {
            // Opens the same app.ini that Program.CreateIni created, in the AppData folder.
            IniFileManager.CreateIni(Path.Combine(AppFolderManager.GetFolder(FolderTypes.AppData), "app.ini"));

            // Only missing keys are written, so values already chosen by the user survive a
            // restart.
            if (!IniFileManager.HasEntry("Localization", "Language"))
            {
                // First time start, set the default language
                IniFileManager.SetValue("Localization", "Language", "en");
            }

            if (!IniFileManager.HasEntry("Log", "level"))
            {
                IniFileManager.SetValue("Log", "level", "0");
            }

            // Only acts when logging is still off: with Log/level "2", ActivateLogs(2) turns it
            // on; "0" or a non-integer such as "abc" leaves it off.
            if (LogManager.GetLogLevel() == 0)
            {
                // Check if log activation is forced on ini file
                bool appIniContainLogLevelEntry = IniFileManager.HasEntry("Log", "level");
                if (appIniContainLogLevelEntry)
                {
                    int iniLogLevel;
                    string logLvlString = IniFileManager.GetValue("Log", "level");
                    if (logLvlString != "0" && int.TryParse(logLvlString, out iniLogLevel))
                    {
                        ActivateLogs(iniLogLevel);
                    }
                }
            }

            // The ini language has to be one of the appLanguages cultures; GetCulture returns null
            // for any other, and that null is then assigned to the UI culture.
            Thread.CurrentThread.CurrentUICulture = GetCulture(IniFileManager.GetLanguage().Replace('_', '-'));
            AppAttributes.Language = IniFileManager.GetLanguage();
            // A reference comparison with the instance stored under "ar"; it is true only when the
            // language resolved to that entry, and false when "ar" is not listed.
            ThemeParser.RightToLeft = Thread.CurrentThread.CurrentUICulture == _cultureHT["ar"];
        }

        /// <summary>
        /// Sets the same level on GlobalProperties and LogManager and points the log file at the
        /// Logs folder under the software name.
        /// </summary>
        internal static void ActivateLogs(int level)
        {
            GlobalProperties.BtESUlog = level;
            LogManager.SetLogLevel(level);
            LogManager.SetLogFileParams(AppAttributes.SoftwareFriendlyName, AppFolderManager.GetFolder(FolderTypes.Logs));
        }
        #endregion

        #region [ AppAttributes Init ]

        internal static void ExtractAppParamsXml(string xmlDllPath, string appParamsXmlFullName)
        {
            // Does the same as InitAppAttributes, but the assembly path and target file are chosen
            // by the caller.
            Assembly xmlDll = Assembly.LoadFile(xmlDllPath);

            Stream strRes = xmlDll.GetManifestResourceStream("appParams.xml");

            BTUtil.Copy(strRes, appParamsXmlFullName);
        }

        public static void InitAppAttributes()
        {
            // Loads the resource assembly from the executable's folder and copies its
            // appParams.xml resource into the temp folder; PropertyParser and
            // LoadDevicesAttributes read that copy.
            string xmlDllPath = Path.Combine(System.Windows.Forms.Application.StartupPath, "AppParams.dll");

            Assembly xmlDll = Assembly.LoadFile(xmlDllPath);

            Stream strRes = xmlDll.GetManifestResourceStream("appParams.xml");
            string appParamsXmlFullName = Path.Combine(Path.GetTempPath(), "appParams.xml");

            BTUtil.Copy(strRes, appParamsXmlFullName);
        }

        public static void RemoveAppAttributesFile()
        {
            string appParamsXmlFullName = Path.Combine(Path.GetTempPath(), "appParams.xml");

            // After deletion PropertyParser has nothing to read and LoadDevicesAttributes skips
            // device parsing, so this belongs after every read.
            if (File.Exists(appParamsXmlFullName))
            {
                BTUtil.SafeDeleteFile(appParamsXmlFullName);
            }
        }

        public static Hashtable GetAppAttributes()
        {
            // Only the first complete build pays the XML cost; later calls return the same table
            // without touching AppAttributes again.
            if (_appAttributesHT != null)
            {
                return _appAttributesHT;
            }

            Hashtable appAttributesHT = new Hashtable();

            appAttributesHT.Add("brand", PropertyParser.GetProperty("appParams/application/brand"));
            appAttributesHT.Add("brandCode", PropertyParser.GetProperty("appParams/application/brandCode"));
            appAttributesHT.Add("kitLanguages", PropertyParser.GetProperty("appParams/application/kitLanguages"));
            appAttributesHT.Add("appLanguages", PropertyParser.GetProperty("appParams/application/appLanguages"));
            appAttributesHT.Add("softwareFriendlyName", PropertyParser.GetProperty("appParams/application/softwareFriendlyName"));
            // Lookups given a default, such as splashMessage and appContext, tolerate a missing
            // node; the others rely on PropertyParser behavior for absent nodes.
            appAttributesHT.Add("splashMessage", PropertyParser.GetProperty("appParams/application/splashMessage", string.Empty));

            string majorVer = PropertyParser.GetProperty("appParams/application/version/v");
            string minorVer = PropertyParser.GetProperty("appParams/application/version/r");
            string revision = PropertyParser.GetProperty("appParams/application/version/b");
            // Joined as v.r.b, so v=2, r=1, b=7 gives "2.1.7".
            appAttributesHT.Add("applicationVersion", string.Format("{0}.{1}.{2}", majorVer, minorVer, revision));

            appAttributesHT.Add("link", PropertyParser.GetProperty("appParams/application/link"));

            // Falls back to "-1"; the value is later read with Int32.Parse, so a non-numeric entry
            // throws a FormatException.
            appAttributesHT.Add("cfgInitializer", PropertyParser.GetProperty("appParams/application/cfgInitializer", "-1"));
            appAttributesHT.Add("appContext", PropertyParser.GetProperty("appParams/application/appContext", string.Empty));

            string[] dependentModules = PropertyParser.GetNodeChildrenAttributeValueList("appParams/application/dependentModules", "regPath");
            // These folders are the ones domain_AssemblyResolve searches.
            AppAttributes.DependentModulesLocation.AddRange(dependentModules);

            // leggo la versione del plugin SdcComponent usata dall'applicazione
            if (PropertyParser.ExistNode("appParams/protocol/watershedVer"))
            {
                appAttributesHT.Add("watershedVer", PropertyParser.GetProperty("appParams/protocol/watershedVer"));
            }

            if (PropertyParser.ExistNode("appParams/protocol/btesu2Ver"))
            {
                appAttributesHT.Add("btesu2Ver", PropertyParser.GetProperty("appParams/protocol/btesu2Ver"));
            }

            if (PropertyParser.ExistNode("appParams/protocol/requestUploadVer"))
            {
                appAttributesHT.Add("requestUploadVer", PropertyParser.GetProperty("appParams/protocol/requestUploadVer"));
            }

            appAttributesHT.Add("workingSessionPasswords", ParseWorkingSessionPassword());

            appAttributesHT.Add("contentType", PropertyParser.GetProperty("appParams/guiMaster/contentType"));
            // Reads the askUserWhenClosing attribute of the guiMaster node, defaulting to false.
            appAttributesHT.Add(appParamsAttributes_askUserOnClosing, CheckModulePresence(guiMasterXPath, appParamsAttributes_askUserOnClosing, false));

            string sdcConfFileName;
            // qua ha più senso non fargli ritornare un bool, ma controllare il null del parametro in uscita
            CheckModulePresence(sdcConfFileXPath, out sdcConfFileName);
            AppAttributes.SdcXmlFileName = sdcConfFileName;

            AppAttributes.ValidityManagerPresent = CheckModulePresence(guiMasterXPath, appParamsAttributes_useValidityManager);

            string nodePath = "appParams/director/onChangeLanguageAction";
            if (PropertyParser.ExistNode(nodePath))
            {
                AppAttributes.ChangeLanguageAction = ParseOnChangeLanguageAction(PropertyParser.GetProperty(nodePath));
            }

            nodePath = "appParams/director/changeLanguageRequireUserConfirmation";
            // Reset to false first, so a missing node gives false and does not keep an earlier
            // value.
            AppAttributes.ChangeLanguageRequireUserConfirmation = false;
            if (PropertyParser.ExistNode(nodePath))
            {
                AppAttributes.ChangeLanguageRequireUserConfirmation = PropertyParser.GetBoolProperty(nodePath);
            }

            // Nomi XPATH per creator_sw_name e creator_sw_ver_sw
            nodePath = "appParams/director/creatorSwNameNameXPath";
            if (PropertyParser.ExistNode(nodePath))
            {
                AppAttributes.CreatorSwNamePath = PropertyParser.GetProperty(nodePath);
            }

            nodePath = "appParams/director/creatorSwVerSwXPath";
            if (PropertyParser.ExistNode(nodePath))
            {
                AppAttributes.CreatorSwVerSwPath = PropertyParser.GetProperty(nodePath);
            }

            // Nomi XPATH per il nome del progetto
            nodePath = "appParams/director/projectAddressBookNameXPath";
            if (PropertyParser.ExistNode(nodePath))
            {
                AppAttributes.ProjectAddressBookNamePath = PropertyParser.GetProperty(nodePath);
            }

            // Nomi XPATH per il parameter UID
            nodePath = "appParams/director/projectParameterUIDXPath";
            if (PropertyParser.ExistNode(nodePath))
            {
                AppAttributes.ProjectParameterUIDPath = PropertyParser.GetProperty(nodePath);
            }

            // Nomi XPATH per il AddressBook UID
            nodePath = "appParams/director/projectAddressBookUIDXPath";
            if (PropertyParser.ExistNode(nodePath))
            {
                AppAttributes.ProjectAddressBookUIDPath = PropertyParser.GetProperty(nodePath);
            }

            // Nomi XPATH per il plant type
            nodePath = "appParams/director/projectPlantTypeXPath";
            if (PropertyParser.ExistNode(nodePath))
            {
                AppAttributes.ProjectPlantTypePath = PropertyParser.GetProperty(nodePath);
            }

            // Nomi XPATH per il calling mode
            nodePath = "appParams/director/projectCallingModeXPath";
            if (PropertyParser.ExistNode(nodePath))
            {
                AppAttributes.ProjectCallingModePath = PropertyParser.GetProperty(nodePath);
            }

            // Voci active in GuiMaster
            AppAttributes.ActiveMenuItems = ParseMenuItems();
           
            AppAttributes.SoftwareFriendlyName = appAttributesHT["softwareFriendlyName"].ToString();
            AppAttributes.SetApplicationVersion(majorVer, minorVer, revision);
            AppAttributes.Brand = appAttributesHT["brand"].ToString();
            AppAttributes.Link = appAttributesHT["link"].ToString();
            AppAttributes.VisualMode = ParseGuiMasterVisualMode(appAttributesHT["contentType"].ToString());

            AppFolderManager.SwFriendlyNameWithVersion = AppAttributes.SoftwareNameWithVersion;
            AppFolderManager.Brand = AppAttributes.Brand;
            // Folder setup needs the name-with-version and brand set just above.
            AppFolderManager.InitAppFolders();

            nodePath = "appParams/guiMaster/nothing/img";
            // The image path is read only in Nothing mode, so the key stays absent for the other
            // modes.
            if (AppAttributes.VisualMode == GuiMasterVisualMode.Nothing && PropertyParser.ExistNode(nodePath))
            {
                appAttributesHT.Add("nothingImagePath", PropertyParser.GetProperty(nodePath));
                AppAttributes.ImagePath = appAttributesHT["nothingImagePath"].ToString();
            }
            
            AppAttributes.CfgInitializer = Int32.Parse(appAttributesHT["cfgInitializer"].ToString());
            AppAttributes.AppContext = appAttributesHT["appContext"].ToString();

            // The cache is published before the device parse because ParseModbusProtocolNode calls
            // GetWorkingSessionPassword, which reads the password table from _appAttributesHT;
            // later Add calls go into this same shared object.
            _appAttributesHT = appAttributesHT;

            if(PropertyParser.ExistNode("appParams/svm/plantRules"))
            {
                appAttributesHT.Add("plantRules", PropertyParser.GetProperty("appParams/svm/plantRules"));
                AppAttributes.PlantRulesXml = appAttributesHT["plantRules"].ToString();
            }

            if (PropertyParser.ExistNode("appParams/svm/multiProjectValidation"))
            {
                appAttributesHT.Add("multiProjectValidation", PropertyParser.GetProperty("appParams/svm/multiProjectValidation"));
                AppAttributes.MultiProjectValidationXml = appAttributesHT["multiProjectValidation"].ToString();
            }
            if (PropertyParser.ExistNode("appParams/plantManager/confFile"))
            {
                appAttributesHT.Add("plantManagerCfgFile", PropertyParser.GetProperty("appParams/plantManager/confFile"));
                AppAttributes.PlantManagerXmlFileName = appAttributesHT["plantManagerCfgFile"].ToString();
            }

            // Parses the devices from the temp XML and registers them in AppAttributes; this is
            // the last step of the build.
            LoadDevicesAttributes();

            return appAttributesHT; 
        }
        
        public static string GetWorkingSessionPassword(string workingSession)
        {
            // Returns an empty string when the table or the session is missing, or when any
            // exception occurs, for example before GetAppAttributes has run.
            try
            {
                Hashtable workingSessionPasswords = _appAttributesHT["workingSessionPasswords"] as Hashtable;
                if (workingSessionPasswords == null)
                {
                    return string.Empty;
                }

                if (!workingSessionPasswords.ContainsKey(workingSession))
                {
                    return string.Empty;
                }

                // Keys are strings, so session 2 is looked up as "2".
                return workingSessionPasswords[workingSession].ToString();
            }
            catch
            {
                return string.Empty;
            }
        }

        private static Hashtable ParseWorkingSessionPassword()
        {
            string appWSNodePath = "appParams/protocol/workingSession";
            string appWSIdAttributeName = "ws";
            string appWSPwdAttributeName = "psw";

            Hashtable workingSessionHT = new Hashtable();

            try
            {
                if (!PropertyParser.ExistNode(appWSNodePath))
                {
                    return workingSessionHT;
                }

                // Children of the workingSession node are paired by position: the i-th ws value
                // maps to the i-th psw value, with a missing attribute giving an empty string.
                string[] wsChildNodeIdValueArray = PropertyParser.GetNodeChildrenAttributeValueList(appWSNodePath, appWSIdAttributeName, string.Empty);
                string[] wsChildNodePwdValueArray = PropertyParser.GetNodeChildrenAttributeValueList(appWSNodePath, appWSPwdAttributeName, string.Empty);

                for (int i = 0; i < wsChildNodeIdValueArray.Length; i++)
                {
                    workingSessionHT.Add(wsChildNodeIdValueArray[i], wsChildNodePwdValueArray[i]);
                }

                return workingSessionHT;
            }
            catch
            {
                // A duplicate ws value or an array length mismatch throws inside the loop, and
                // then the whole table is discarded and returned empty.
                return new Hashtable();
            }
        }

        private static BabelFishStyle ParseBabelFishMode(string mode)
        {
            // The match is trimmed and case-insensitive; any other text maps to Unknown.
            switch (mode.Trim().ToLower())
            {
                case "mh200n":
                    return BabelFishStyle.MH200N;

                case "bmne500":
                    return BabelFishStyle.BMNE500;

                default:
                    return BabelFishStyle.Unknown;
            }
        }

        private static GuiMasterVisualMode ParseGuiMasterVisualMode(string visualMode)
        {
            // Trimmed and lower-cased, so " SDC " matches; unknown text gives the value -1, which
            // is none of the named cases here.
            switch (visualMode.Trim().ToLower())
            {
                case visualModeSdc:
                    return GuiMasterVisualMode.Sdc;

                case visualModePPManager:
                    return GuiMasterVisualMode.PPMananger;

                case visualModeNothing:
                    return GuiMasterVisualMode.Nothing;

                default:
                    return (GuiMasterVisualMode)(-1);
            }
        }

        private static ManagedProtocolProvider ParseProtocolManagerType(string protocol)
        {
            // Uses the same protocol keywords as ParseProtocolNode; unknown text gives -1.
            switch (protocol.Trim().ToLower())
            {
                case protocolModbus:
                    return ManagedProtocolProvider.Modbus;

                case protocolBTEsu:
                    return ManagedProtocolProvider.BtESU;

                case protocolPelsario:
                    return ManagedProtocolProvider.PelsaRio;

                default:
                    return (ManagedProtocolProvider)(-1);
            }
        }

        private static OnChangeLanguageAction ParseOnChangeLanguageAction(string s)
        {
            // Only "changedevice", in any case, selects ChangeDevice; everything else gives
            // Nothing.
            switch (s.ToLower().Trim())
            {
                case changeDeviceAttributeName:
                    return OnChangeLanguageAction.ChangeDevice;

                default:
                    return OnChangeLanguageAction.Nothing;
            }
        }

        internal static ExtraFilesWithRules ParseExtras(XmlNode extraNode)
        {
            ExtraFilesWithRules extraFilesWithRules = new ExtraFilesWithRules();

            // Each of the five sections is optional; a missing one leaves the matching property at
            // whatever ExtraFilesWithRules sets by default.
            XmlNode projectNode = extraNode.SelectSingleNode(projectConst);
            XmlNode uploadNode = extraNode.SelectSingleNode(uploadConst);
            XmlNode downloadNode = extraNode.SelectSingleNode(downloadConst);
            XmlNode fwUpdateNode = extraNode.SelectSingleNode(fwUpdateConst);
            XmlNode defaultNode = extraNode.SelectSingleNode(defaultConst);

            if (projectNode != null)
            {
                // A project section needs a dir attribute; without it, Attributes["dir"] is null
                // and reading InnerText throws.
                extraFilesWithRules.ProjectXmlDir = projectNode.Attributes["dir"].InnerText;
                extraFilesWithRules.ProjectExtras = GetExtraFilesWithRulesList(projectNode);
            }

            if (uploadNode != null)
            {
                extraFilesWithRules.UploadExtras = GetExtraFilesWithRulesList(uploadNode);
            }

            if (downloadNode != null)
            {
                extraFilesWithRules.DownloadExtras = GetExtraFilesWithRulesList(downloadNode);
            }

            if (fwUpdateNode != null)
            {
                extraFilesWithRules.FwUpdateExtras = GetExtraFilesWithRulesList(fwUpdateNode);
            }

            if (defaultNode != null)
            {
                extraFilesWithRules.DefaultExtras = GetExtraFilesWithRulesList(defaultNode);
            }

            return extraFilesWithRules;
        }

        private static List<ExtraItem> GetExtraFilesWithRulesList(XmlNode node)
        {
            List<ExtraItem> result = new List<ExtraItem>();

            if (node == null)
            {
                return result;
            }

            foreach (XmlNode n in node.ChildNodes)
            {
                // Only element children become items, so comments and text between them are
                // skipped.
                if (n.NodeType == XmlNodeType.Element)
                {
                    ExtraItem item = GetExtraItem(n);

                    // Nested dep/item elements become dependants of their parent item; they are
                    // not returned as separate list entries.
                    XmlNodeList depNodes = n.SelectNodes("dep/item");
                    if (depNodes != null && depNodes.Count > 0)
                    {
                        foreach (XmlNode d in depNodes)
                        {
                            ExtraItem depItem = GetExtraItem(d);
                            item.AddDependantItem(depItem);
                        }
                    }
                    result.Add(item);
                }
            }

            return result;
        }

        private static ExtraItem GetExtraItem(XmlNode n)
        {
            // Every item needs a dir attribute; the other three attributes are optional.
            string dir = n.Attributes["dir"].InnerText;

            bool ignoreMandatory = mandatoryDefaultValue;
            if (n.Attributes["mandatory"] != null)
            {
                // A failed parse sets the out value to false, and int.TryParse below sets 0, so
                // unreadable text such as action="x" ends up the same as the defaults.
                bool.TryParse(n.Attributes["mandatory"].InnerText, out ignoreMandatory);
            }

            int action = actionDefaultValue;
            if (n.Attributes["action"] != null)
            {
                int.TryParse(n.Attributes["action"].InnerText, out action);
            }

            bool confDependantMandatory = confDependantDefaultValue;
            if (n.Attributes["confDependant"] != null)
            {
                bool.TryParse(n.Attributes["confDependant"].InnerText, out confDependantMandatory);
            }

            return new ExtraItem(dir, ignoreMandatory, action, confDependantMandatory);
        }

        private static MenuItems ParseMenuItems()
        {
            // Init result value
            MenuItems result = MenuItems.None;

            string nodeName = "appParams/guiMaster/menus";
            // Ids and show flags are paired by index, so each child node is expected to carry both
            // attributes in the same order.
            string[] menuIds = PropertyParser.GetNodeChildrenAttributeValueList(nodeName, "id");
            string[] menuContent = PropertyParser.GetNodeChildrenAttributeValueList(nodeName, "show");

            int itemsToRead = menuIds.Length;
            for (int idx = 0; idx < itemsToRead; idx++)
            {
                string id = menuIds[idx];
                string show = menuContent[idx];

                // Flags are OR-ed together: file shown and tools shown yields FileMenu |
                // ToolsMenu.
                result |= ParseSingleMenuItem(id, show);
            }

            nodeName = "appParams/guiMaster/bars";
            menuIds = PropertyParser.GetNodeChildrenAttributeValueList(nodeName, "id");
            menuContent = PropertyParser.GetNodeChildrenAttributeValueList(nodeName, "show");

            itemsToRead = menuIds.Length;
            for (int idx = 0; idx < itemsToRead; idx++)
            {
                string id = menuIds[idx];
                string show = menuContent[idx];

                result |= ParseSingleMenuItem(id, show);
            }

            return result;
        }

        private static MenuItems ParseSingleMenuItem(string id, string show)
        {
            MenuItems result = MenuItems.None;
            if (id == null || show == null)
            {
                return result;
            }

            bool showIt;
            // bool.TryParse accepts "true" or "True" but not "1" or "yes", so those hide the item.
            if (!bool.TryParse(show, out showIt))
            {
                showIt = false;
            }

            if (!showIt)
            {
                return result;
            }

            // The id is trimmed and lower-cased; an unknown id adds no flag.
            switch (id.Trim().ToLower())
            {
                case "file":
                    result = MenuItems.FileMenu;
                    break;

                case "tools":
                    result = MenuItems.ToolsMenu;
                    break;

                case "import":
                    result = MenuItems.Import;
                    break;

                case "printtofile":
                    result = MenuItems.PrintToFile;
                    break;

                case "csvexport":
                    result = MenuItems.CsvExport;
                    break;

                case "language":
                    result = MenuItems.LanguageBar;
                    break;

                case "info":
                    result = MenuItems.InfoPanel;
                    break;

                // The "modbus" and "ppmanager" ids reuse the protocol and visual-mode constants.
                case protocolModbus:
                    result = MenuItems.ModbusBar;
                    break;

                case "matricial":
                    result = MenuItems.MatricialBar;
                    break;

                case visualModePPManager:
                    result = MenuItems.PPManagerBar;
                    break;
            }

            return result;
        }

        private static bool CheckModulePresence(string xPath, out string xmlConfFile)
        {
            // Sets the out value to the node text and returns true when the node exists; otherwise
            // the out value is null and the result false.
            xmlConfFile = null;
            if (PropertyParser.ExistNode(xPath))
            {
                xmlConfFile = PropertyParser.GetProperty(xPath);
                return true;
            }
            return false;
        }

        private static bool CheckModulePresence(string xPath, string attributeName, bool defValue)
        {
            // Returns the attribute value read as a bool, or defValue when the parser has nothing.
            return PropertyParser.GetNodeAttribute(xPath, attributeName, defValue);
        }

        private static bool CheckModulePresence(string xPath, string attributeName)
        {
            return CheckModulePresence(xPath, attributeName, false);
        }
        #endregion
        #region [ Logs ]

        internal static void LogBTFileInfoList(List<BTFileInfo> files, string headerDescription)
        {
            if (!string.IsNullOrEmpty(headerDescription))
            {
                // The header is logged once, followed by one line per file in list order.
                LogManager.Log(">>>>>>>>> {0} >>>>>>>>>", headerDescription);
            }

            foreach (BTFileInfo info in files)
            {
                LogBTFileInfo(info);
            }
        }

        internal static void LogBTFileInfo(BTFileInfo finfoLog, string headerDescription)
        {
            if (!string.IsNullOrEmpty(headerDescription))
            {
                LogManager.Log(">>>>>>>>> {0} >>>>>>>>>", headerDescription);
            }

            string filePath;
            // A null entry or a null path is logged as "Null", so logging never dereferences a
            // missing object.
            if (finfoLog == null)
            {
                filePath = "Null";
            }
            else if (finfoLog.FullPath == null)
            {
                filePath = "Null";
            }
            else
            {
                filePath = finfoLog.FullPath;
            }

            LogManager.Log("File: {0}", filePath);
        }

        internal static void LogBTFileInfo(BTFileInfo finfoLog)
        {
            LogBTFileInfo(finfoLog, null);
        }

        internal static List<GenericTreeItem> GetModbusNodeList()
        {
            List<GenericTreeItem> nodes = new List<GenericTreeItem>();

            try
            {
                // Uses only the first device of the Modbus helper; when there is none, or any step
                // fails, the catch returns an empty list.
                ParametersTree dpSet = AppHelper.Mdev.DeviceInfos.First().DeviceParametersSet;
                nodes = dpSet.NodesTreeWithCategoriesAndParameters;
            }
            catch
            {
                nodes = new List<GenericTreeItem>();
            }

            return nodes;
        }
        #endregion

        private static void LoadDevicesAttributes()
        {
            // The temp copy is read with XmlDocument here, so the device nodes can be walked as a
            // tree; a missing file means no devices are registered.
            string appParamsFullName = Path.Combine(Path.GetTempPath(), "appParams.xml");
            if (File.Exists(appParamsFullName))
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(appParamsFullName);

                ParseDevices(doc.SelectSingleNode("appParams/devices"));
            }
        }

        private static void ParseDevices(XmlNode xnDevices)
        {
            if (xnDevices != null)
            {
                XmlNodeList xnDeviceList = xnDevices.SelectNodes("device");
                foreach (XmlNode xnDevice in xnDeviceList)
                {
                    // Every device node needs an id attribute, which keys its entry in
                    // AppAttributes.
                    string id = xnDevice.Attributes["id"].InnerText;
                    AppAttributes.AddDeviceAttribute(id, ParseSingleDevice(xnDevice));
                }
            }
        }

        /// <summary>
        /// Fills the DeviceAttributes step by step from optional child sections; a section that is
        /// absent leaves its properties at their defaults.
        /// </summary>
        private static DeviceAttributes ParseSingleDevice(XmlNode xnDevice)
        {
            if (xnDevice != null)
            {
                DeviceAttributes devAttr = new DeviceAttributes();

                // Tipo dispositivo
                devAttr.DeviceType = new DeviceTypeIdentifier(xnDevice.Attributes["id"].InnerText);

                // Extras
                XmlNode xnExtra = xnDevice.SelectSingleNode("extra");
                if (xnExtra != null)
                {
                    devAttr.ExtraFilesWithRules = ParseExtras(xnExtra);
                }

                // Confgen, sdc
                XmlNode xnSdcXmlFileName = xnDevice.SelectSingleNode("sdc/xml");
                if (xnSdcXmlFileName != null)
                {
                    devAttr.SdcXmlFileName = xnSdcXmlFileName.InnerText;
                }

                // Director
                XmlNode xnDirector = xnDevice.SelectSingleNode("director");
                // The XPath defaults below apply only when a director section exists; without it
                // none of these paths are set.
                if (xnDirector != null)
                {
                    devAttr.LocalizerPresent = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(xnDirector, appParamsAttributes_useLocalizer, false);
                    devAttr.ManageProjectFile = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(xnDirector, appParamsAttributes_manageProject, false);
                    
                    XmlNode xnSvm = xnDirector.SelectSingleNode("svm/xml");
                    if (xnSvm != null)
                    {
                        devAttr.SvmXmlFileName = xnSvm.InnerText;
                    }

                    XmlNode xnPrjConvConf2Prj = xnDirector.SelectSingleNode("prjConversion/conf2prj");
                    // A missing conversion file name becomes an empty string instead of null.
                    devAttr.Conf2PrjFileName = xnPrjConvConf2Prj != null ? xnPrjConvConf2Prj.InnerText : string.Empty;

                    XmlNode xnPrjConvPrj2Conf = xnDirector.SelectSingleNode("prjConversion/prj2conf");
                    devAttr.Prj2ConfFileName = xnPrjConvPrj2Conf != null ? xnPrjConvPrj2Conf.InnerText : string.Empty;

                    XmlNode xnProjectNameXPath = xnDirector.SelectSingleNode("projectNameXPath");
                    // Each XPath node overrides a built-in default path, so a device only lists
                    // the paths that differ from the defaults.
                    devAttr.ProjectNamePath = xnProjectNameXPath != null? xnProjectNameXPath.InnerText : "configurator/setup/projectName";

                    XmlNode xnDeviceLangXPath = xnDirector.SelectSingleNode("deviceLangXPath");
                    devAttr.DeviceLangPath = xnDeviceLangXPath != null? xnDeviceLangXPath.InnerText : "configurator/setup/device/lang";

                    XmlNode xnTimeZoneXPath = xnDirector.SelectSingleNode("timeZoneXPath");
                    devAttr.TimeZonePath = xnTimeZoneXPath != null? xnTimeZoneXPath.InnerText : "configurator/setup/clock/timezone";

                    XmlNode xnDeviceTypeXPath = xnDirector.SelectSingleNode("deviceTypeXPath");
                    devAttr.DeviceTypePath = xnDeviceTypeXPath != null? xnDeviceTypeXPath.InnerText : "project/device/model";

                    XmlNode xnPEEnabledXPath = xnDirector.SelectSingleNode("PEEnabledXPath");
                    devAttr.PEEnabledPath = xnPEEnabledXPath != null ? xnPEEnabledXPath.InnerText : "project/device/ip_vdes/entrance_panels/enabled";

                    XmlNode xnPEBaseAddressXPath = xnDirector.SelectSingleNode("PEBaseAddressXPath");
                    devAttr.PEBaseAddressPath = xnPEBaseAddressXPath != null ? xnPEBaseAddressXPath.InnerText : "project/device/ip_vdes/base_address/entrance_panels_system";

                    XmlNode xnPELowAddressXPath = xnDirector.SelectSingleNode("PELowAddressXPath");
                    devAttr.PELowAddressPath = xnPELowAddressXPath != null ? xnPELowAddressXPath.InnerText : "project/device/ip_vdes/entrance_panels/low_address";

                    XmlNode xnPEHighAddressXPath = xnDirector.SelectSingleNode("PEHighAddressXPath");
                    devAttr.PEHighAddressPath = xnPEHighAddressXPath != null ? xnPEHighAddressXPath.InnerText : "project/device/ip_vdes/entrance_panels/high_address";

                    XmlNode xnPIEnabledXPath = xnDirector.SelectSingleNode("PIEnabledXPath");
                    devAttr.PIEnabledPath = xnPIEnabledXPath != null ? xnPIEnabledXPath.InnerText : "project/device/ip_vdes/handsets/enabled";

                    XmlNode xnPIBaseAddressXPath = xnDirector.SelectSingleNode("PIBaseAddressXPath");
                    devAttr.PIBaseAddressPath = xnPIBaseAddressXPath != null ? xnPIBaseAddressXPath.InnerText : "project/device/ip_vdes/base_address/handsets_system";

                    XmlNode xnPILowAddressXPath = xnDirector.SelectSingleNode("PILowAddressXPath");
                    devAttr.PILowAddressPath = xnPILowAddressXPath != null ? xnPILowAddressXPath.InnerText : "project/device/ip_vdes/handsets/low_address";

                    XmlNode xnPIHighAddressXPath = xnDirector.SelectSingleNode("PIHighAddressXPath");
                    devAttr.PIHighAddressPath = xnPIHighAddressXPath != null ? xnPIHighAddressXPath.InnerText : "project/device/ip_vdes/handsets/high_address";
                }

                // Protocol
                XmlNode xnProtocol = xnDevice.SelectSingleNode("protocol");
                // Fills Protocol and ProtocolInformations through ParseProtocolNode.
                if (xnProtocol != null)
                {
                    ParseProtocolNode(xnProtocol, ref devAttr);
                }

                // Application
                XmlNode xnApplication = xnDevice.SelectSingleNode("application/dwnRange");
                if (xnApplication != null)
                {
                    // The download, upload and update ranges are stored as raw text, without
                    // validation.
                    devAttr.DwnRange = xnApplication.InnerText;
                }

                xnApplication = xnDevice.SelectSingleNode("application/uplRange");
                if (xnApplication != null)
                {
                    devAttr.UplRange = xnApplication.InnerText;
                }

                xnApplication = xnDevice.SelectSingleNode("application/updRange");
                if (xnApplication != null)
                {
                    devAttr.UpdRange = xnApplication.InnerText;
                }

                return devAttr;
            }

            return null;
        }

        private static void ParseProtocolNode(XmlNode xnProtocol, ref DeviceAttributes deviceAttributes)
        {
            if (xnProtocol == null)
            {
                return;
            }

            // A protocol node with no type attribute leaves Protocol unchanged; an unknown type
            // sets it to -1 and adds no protocol information.
            if (xnProtocol.Attributes["type"] != null)
            {
                switch (xnProtocol.Attributes["type"].InnerText.Trim().ToLower())
                {
                    case protocolModbus:
                        ParseModbusProtocolNode(xnProtocol, ref deviceAttributes);
                        break;

                    case protocolBTEsu:
                        ParseBTEsuProtocolNode(xnProtocol, ref deviceAttributes);
                        break;

                    case protocolPelsario:
                        ParsePelsarioProtocolNode(xnProtocol, ref deviceAttributes);
                        break;

                    default:
                        deviceAttributes.Protocol = (ManagedProtocolProvider)(-1);
                        break;
                }
            }
        }

        private static void ParseBTEsuProtocolNode(XmlNode xnProtocol, ref DeviceAttributes deviceAttributes)
        {
            deviceAttributes.Protocol = ManagedProtocolProvider.BtESU;
            BTEsuProtocolInfos protocolInfos = new BTEsuProtocolInfos();

            // These child nodes are required: SelectSingleNode returns null for an absent one, and
            // reading InnerText then throws.
            protocolInfos.Btesu2Ver = xnProtocol.SelectSingleNode("btesu2Ver").InnerText;
            protocolInfos.WatershedVer = xnProtocol.SelectSingleNode("watershedVer").InnerText;
            protocolInfos.RequestUploadVer = xnProtocol.SelectSingleNode("requestUploadVer").InnerText;
            protocolInfos.ManagedFirmwareVersion = xnProtocol.SelectSingleNode("managedFirmwareVersion").InnerText;

            // Subnetwork values are optional and stay unset when absent.
            if (xnProtocol.SelectSingleNode("subnetwork/address") != null)
            {
                protocolInfos.SubnetworkAddress = xnProtocol.SelectSingleNode("subnetwork/address").InnerText;
            }

            if (xnProtocol.SelectSingleNode("subnetwork/net_mask") != null)
            {
                protocolInfos.SubnetworkNetMask = xnProtocol.SelectSingleNode("subnetwork/net_mask").InnerText;
            }

            if (xnProtocol.SelectSingleNode("subnetwork/host_address") != null)
            {
                protocolInfos.SubnetworkHostAddress = xnProtocol.SelectSingleNode("subnetwork/host_address").InnerText;
            }

            protocolInfos.DeviceFriendlyName = xnProtocol.SelectSingleNode("deviceFriendlyName").InnerText;
            protocolInfos.DeviceCodeEthOpen = xnProtocol.SelectSingleNode("deviceCodeEthOpen").InnerText;
            protocolInfos.DeviceCodeUSB = xnProtocol.SelectSingleNode("deviceCodeUSB").InnerText;
            protocolInfos.DeviceID = xnProtocol.SelectSingleNode("deviceID").InnerText;

            // Integer values come from GetIntProperty, so a missing or non-numeric node gives -1.
            protocolInfos.SupportedProtocols = BTEsuManager.ParseSupportedProtocols(GetIntProperty(xnProtocol, "supportedProtocols"));
            // A child without a value attribute contributes null.
            protocolInfos.UsbVIdsPids = GetNodeChildrenAttributeValueList(xnProtocol, "usbVidsPids", "value", null);
            protocolInfos.RebootMinDelay = GetIntProperty(xnProtocol, "tuning/rebootMinDelay");
            protocolInfos.UsbSerialTransferResultTimeoutFactor = GetIntProperty(xnProtocol, "tuning/usbSerialTransferResultTimeoutFactor");
            protocolInfos.UsbSerialDefaultReadTimeout = GetIntProperty(xnProtocol, "tuning/usbSerialDefaultReadTimeout");
            protocolInfos.UsbSerialTxDelay = GetIntProperty(xnProtocol, "tuning/usbSerialTxDelay");
            protocolInfos.RetryDelayOnReboot = GetIntProperty(xnProtocol, "tuning/retryDelayOnReboot");
            protocolInfos.SerialOpenPortRetry = GetIntProperty(xnProtocol, "tuning/serialOpenPortRetry");
            protocolInfos.SerialOpenPortDelayOnRetry = GetIntProperty(xnProtocol, "tuning/serialOpenPortDelayOnRetry");
            protocolInfos.ConfPwd = xnProtocol.SelectSingleNode("passwords/confPwd").InnerText;
            protocolInfos.DefaultPwd = xnProtocol.SelectSingleNode("passwords/defaultPwd").InnerText;
            protocolInfos.ExtraPwd = xnProtocol.SelectSingleNode("passwords/extraPwd").InnerText;
            protocolInfos.ServicePackPassword = xnProtocol.SelectSingleNode("passwords/zipFrwPassword").InnerText;
            protocolInfos.Ftp_user_uploadCfg = xnProtocol.SelectSingleNode("passwords/ftp/ftp_user_uploadCfg").InnerText;
            protocolInfos.Ftp_pwd_uploadCfg = xnProtocol.SelectSingleNode("passwords/ftp/ftp_pwd_uploadCfg").InnerText;
            protocolInfos.Ftp_user_downloadCfg = xnProtocol.SelectSingleNode("passwords/ftp/ftp_user_downloadCfg").InnerText;
            protocolInfos.Ftp_pwd_downloadCfg = xnProtocol.SelectSingleNode("passwords/ftp/ftp_pwd_downloadCfg").InnerText;
            protocolInfos.Ftp_user_updateFw = xnProtocol.SelectSingleNode("passwords/ftp/ftp_user_updateFw").InnerText;
            protocolInfos.Ftp_pwd_updateFw = xnProtocol.SelectSingleNode("passwords/ftp/ftp_pwd_updateFw").InnerText;
            protocolInfos.Ftp_user_ConfRecovery = xnProtocol.SelectSingleNode("passwords/ftp/ftp_user_ConfRecovery").InnerText;
            protocolInfos.Ftp_pwd_ConfRecovery = xnProtocol.SelectSingleNode("passwords/ftp/ftp_pwd_ConfRecovery").InnerText;
            protocolInfos.Ftp_user_UpdateRecovery = xnProtocol.SelectSingleNode("passwords/ftp/ftp_user_UpdateRecovery").InnerText;
            protocolInfos.Ftp_pwd_UpdateRecovery = xnProtocol.SelectSingleNode("passwords/ftp/ftp_pwd_UpdateRecovery").InnerText;

            if (xnProtocol.SelectSingleNode("customCheck") != null)
            {
                // The id attribute must be an integer, since int.Parse throws otherwise.
                protocolInfos.CustomCheck = int.Parse(xnProtocol.SelectSingleNode("customCheck").Attributes["id"].Value);
                // With id 4 three extra file names are needed; the first is placed under the
                // device's CfgRestoreFolder and the other two under its DeviceFolder.
                if (protocolInfos.CustomCheck == 4)
                {
                    protocolInfos.CustomChecksParameters.Add("extraServicePackFileName", Path.Combine(deviceAttributes.CfgRestoreFolder, xnProtocol.SelectSingleNode("customCheck/extraServicePackFileName").InnerText));
                    protocolInfos.CustomChecksParameters.Add("conf2prj", Path.Combine(deviceAttributes.DeviceFolder, xnProtocol.SelectSingleNode("customCheck/conf2prj").InnerText));
                    protocolInfos.CustomChecksParameters.Add("prj2conf", Path.Combine(deviceAttributes.DeviceFolder, xnProtocol.SelectSingleNode("customCheck/prj2conf").InnerText));
                }
            }

            deviceAttributes.ProtocolInformations = protocolInfos;
        }

        private static void ParseModbusProtocolNode(XmlNode xnProtocol, ref DeviceAttributes deviceAttributes)
        {
            deviceAttributes.Protocol = ManagedProtocolProvider.Modbus;
            ModbusProtocolInfos protocolInfos = new ModbusProtocolInfos();

            protocolInfos.Bauderate = xnProtocol.SelectSingleNode("bauderate").InnerText;
            protocolInfos.DeviceAddress = xnProtocol.SelectSingleNode("deviceAddress").InnerText;
            protocolInfos.ProtocolType = xnProtocol.SelectSingleNode("protocolType").InnerText;

            // A value of 0 or more from GlobalProperties.GetExpert, set by the /expert switch in
            // Program.Main, overrides the session stored in the ini.
            if (GlobalProperties.GetExpert() >= 0)
            {
                protocolInfos.WorkingSession = GlobalProperties.GetExpert();
            }
            else
            {
                // On first use the ini gets session "1", so the parse below then reads 1.
                if (!IniFileManager.DoesWorkingSessionModeExists())
                {
                    IniFileManager.SetWorkingSessionMode("1");
                }

                // A stored value that is not an integer stops parsing with a localized
                // BTException, whose message text is taken from the workingSession node.
                if (!int.TryParse(IniFileManager.GetWorkingSessioneMode(), out protocolInfos.WorkingSession))
                {
                    throw new BTException(string.Format(Localize.GetString("err.IntegerValueNeeded"), "workingSession", xnProtocol.SelectSingleNode("workingSession").InnerText));
                }
            }

            // Looks up by the session number as text, so session 1 reads the entry keyed "1"; this
            // depends on _appAttributesHT having been published in GetAppAttributes.
            protocolInfos.WorkingSessionPassword = GetWorkingSessionPassword(protocolInfos.WorkingSession.ToString());
            protocolInfos.ConfFilePath = xnProtocol.SelectSingleNode("confFilePath").InnerText;

            deviceAttributes.ProtocolInformations = protocolInfos;
        }

        private static void ParsePelsarioProtocolNode(XmlNode xnProtocol, ref DeviceAttributes deviceAttributes)
        {
            deviceAttributes.Protocol = ManagedProtocolProvider.PelsaRio;
            PELSARIOProtocolInfos protocolInfos = new PELSARIOProtocolInfos();

            protocolInfos.ManagedFirmwareVersion = xnProtocol.SelectSingleNode("managedFirmwareVersion").InnerText;
            protocolInfos.DeviceFriendlyName = xnProtocol.SelectSingleNode("deviceFriendlyName").InnerText;
            protocolInfos.DeviceCodeUSB = xnProtocol.SelectSingleNode("deviceCodeUSB").InnerText;
            protocolInfos.DeviceID = xnProtocol.SelectSingleNode("deviceID").InnerText;
            // Uses this class's own ParseSupportedProtocols, while the BTEsu branch uses
            // BTEsuManager's.
            protocolInfos.SupportedProtocols = ParseSupportedProtocols(GetIntProperty(xnProtocol, "supportedProtocols"));
            protocolInfos.UsbVIdsPids = GetNodeChildrenAttributeValueList(xnProtocol, "usbVidsPids", "value", null);
            protocolInfos.ConfPwd = xnProtocol.SelectSingleNode("passwords/confPwd").InnerText;
            protocolInfos.DefaultPwd = xnProtocol.SelectSingleNode("passwords/defaultPwd").InnerText;
            protocolInfos.ExtraPwd = xnProtocol.SelectSingleNode("passwords/extraPwd").InnerText;
            protocolInfos.ServicePackPassword = xnProtocol.SelectSingleNode("passwords/zipFrwPassword").InnerText;

            deviceAttributes.ProtocolInformations = protocolInfos;
        }

        public static int GetIntProperty(XmlNode xnParent, string nodeName)
        {
            // Uses -1 as the value for missing or invalid input.
            return GetIntProperty(xnParent, nodeName, -1);
        }

        private static int GetIntProperty(XmlNode xnParent, string childNodeName, int defVal)
        {
            int propertyVal = defVal;
            string strValue;

            // Any exception during the lookup, such as a null parent or a malformed XPath, returns
            // the default.
            try
            {
                if (xnParent.SelectSingleNode(childNodeName) != null)
                {
                    strValue = xnParent.SelectSingleNode(childNodeName).InnerText;
                }
                else
                {
                    return propertyVal;
                }
            }
            catch
            {
                return propertyVal;
            }

            // A node holding "250" gives 250; an empty or non-numeric node such as "fast" gives
            // the default.
            return GetIntPropertyValue(strValue, defVal);
        }

        private static int GetIntPropertyValue(string strValue, int defVal)
        {
            int intValue;
            if (int.TryParse(strValue, out intValue))
            {
                return intValue;
            }
            else
            {
                return defVal;
            }
        }

        public static string[] GetNodeChildrenAttributeValueList(XmlNode xnParent, string xPath, string attributeName, string defaultValue)
        {
            // The path is resolved relative to xnParent; a missing node yields an empty array, not
            // null.
            XmlNode xnNode = xnParent.SelectSingleNode(xPath);
            if (xnNode == null)
            {
                return new string[0];
            }

            XmlNodeList xnList = xnNode.ChildNodes;

            List<string> stringList = new List<string>();

            foreach (XmlNode xn in xnList)
            {
                // Comments are skipped so they do not add entries; a child without the attribute
                // contributes defaultValue.
                if (xn.NodeType != XmlNodeType.Comment)
                {
                    stringList.Add(xn.Attributes[attributeName] != null ? xn.Attributes[attributeName].Value : defaultValue);
                }
            }

            return stringList.ToArray();
        }

        internal static SupportedProtocol ParseSupportedProtocols(int val)
        {
            // The -1 start value only supplies the enum type to Enum.Parse.
            SupportedProtocol result = (SupportedProtocol)(-1);
            // Enum.Parse accepts any integer string, so 3 gives (SupportedProtocol)3 even when no
            // named member equals 3.
            result = (SupportedProtocol)Enum.Parse(result.GetType(), val.ToString());

            return result;
        }
    }
}
