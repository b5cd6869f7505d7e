/*
 * Static application state for the GUI master: the language setup, resource string lookup,
 * application attributes read from a hashtable, and the exit confirmation.
 * AppAttributes.AppLanguages must be set before InitApplication runs, for example by
 * GetAppAttributes, because building the culture list splits that string. InitApplication builds
 * the culture list and then the culture table from it. It then picks AppLanguage from the current
 * UI culture, loads ResourceManager for that language, and passes the modules on to AppHelper.
 * GetString and GetLanguageNameFromCode read ResourceManager, so they work only after
 * InitApplication or InitResourceManager has run.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Windows.Controls;
using System.Windows.Forms;
using CalraVia.Core.Resources;
using CalraVia.GUI.CommonComponents.Misc;
using CalraVia.GUI.DeviceSelector;
using CalraVia.GUI.PlantManager;
using CalraVia.GUI.Template.v2;
using CalraVia.GUI.UPNPSearcher;
using CalraVia.GUIMasterCommon;
using CalraVia.SDC;
using CalraVia.BTValidityManagerWpf;

namespace calravia.GUIMaster.Utilities
{
    internal class GenericUtilities
    {

        /// <summary>
        /// Holds one CultureInfo per comma-separated entry of AppAttributes.AppLanguages, in hyphen
        /// form: "en_US" becomes "en-US".
        /// </summary>
        internal static List<CultureInfo> CultureList { get; private set; }

        private static string _appLanguage;
        /// <summary>
        /// Kept in underscore form, such as "en_US" or "it", and used as the suffix of the resource
        /// name in InitResourceManager.
        /// </summary>
        internal static string AppLanguage
        {
            get
            {
                return _appLanguage;
            }
            set
            {
                _appLanguage = value;
            }
        }

        /// <summary>
        /// Keyed by CultureInfo.Name, which is the hyphen form. A language listed twice makes
        /// Hashtable.Add throw in InitCultureHT.
        /// </summary>
        internal static Hashtable CultureHT { get; private set; }
        internal static TxtResourceManager ResourceManager { get; private set; }
        internal static bool IsValidatorVisible { get; set; }
        private static BTThemeParser _tp;
        internal static MenuItems MenuItems { get; private set; }

        /// <summary>
        /// When false, AskUserCloseApp returns true and shows no dialog.
        /// </summary>
        internal static bool AskUserWhenClosing { get; set; }

        internal static BTThemeParser ThemeParser
        {
            get
            {
                return _tp;
            }
            set
            {
                _tp = value;
            }
        }

        /// <summary>
        /// The steps must run in this order. The culture list must exist before AppLanguage is
        /// chosen from it, and AppLanguage must be set before InitResourceManager builds the
        /// resource name.
        /// </summary>
        internal static void InitApplication(Boolean isValidatorVisible,
                                             MenuItems menuItems,
                                             SDCManager sdcModule,
                                             ValidityManager validityManagerModule,
                                             GuiMasterVisualMode visualMode,
                                             string imagePath,
                                             UPNPSearcherManager uPNPSearcherManager,
                                             PlantManagerManager plantManagerManager,
                                             DeviceSelectorManager deviceSelectorManager)
        {
            InitCultureList();
            InitCultureHT();

            // If the exact UI culture is listed, it is used: "en-US" listed gives "en_US".
            // Otherwise its parent is used without checking that the parent is listed: "it-CH"
            // gives "it".
            AppLanguage = (CultureList.Exists(cl => cl.Name == Thread.CurrentThread.CurrentUICulture.Name)
                               ? Thread.CurrentThread.CurrentUICulture.Name
                               : Thread.CurrentThread.CurrentUICulture.Parent.Name)
                              .Replace('-', '_');
            InitResourceManager();

            MenuItems = menuItems;
            IsValidatorVisible = isValidatorVisible;

            AppHelper.InitManagers(sdcModule, validityManagerModule, visualMode, imagePath, uPNPSearcherManager, plantManagerManager, deviceSelectorManager);
        }

        #region LanguageManager

        internal static void InitResourceManager()
        {
            // For AppLanguage "it", the resource name becomes "GUIMaster.strings.it".
            ResourceManager = LanguageManager.InitLanguage("GUIMaster.Resources",
                                                           string.Format("GUIMaster.strings.{0}", AppLanguage), AppLanguage);
        }

        /// <summary>
        /// Expects the hyphen form of a name. An unknown name gives null, because the Hashtable
        /// indexer returns null for a missing key.
        /// </summary>
        internal static CultureInfo GetCulture(string name)
        {
            return CultureHT[name] as CultureInfo;
        }

        internal static Boolean CheckLanguageAvailability(string name)
        {
            // String.Contains runs on the whole comma-separated list, not entry by entry. So part
            // of an entry also matches: "en" is found in "en_US,it".
            return AppAttributes.AppLanguages.Contains(name.Replace('-', '_'));
        }

        private static void InitCultureList()
        {
            CultureList = new List<CultureInfo>();
            foreach (string lang in AppAttributes.AppLanguages.Split(','))
            {
                // Entries are not trimmed, and CultureInfo throws CultureNotFoundException for a
                // name it does not know.
                CultureList.Add(new CultureInfo(lang.Replace("_", "-")));
            }
        }

        private static void InitCultureHT()
        {
            CultureHT = new Hashtable();
            foreach (var cultureInfo in CultureList)
            {
                CultureHT.Add(cultureInfo.Name, cultureInfo);
            }
        }

        #endregion LanguageManager

        /// <summary>
        /// Takes culture codes in hyphen form, as the "zh-CN" and "zh-TW" cases show, not the
        /// underscore form of AppLanguage. Any code not listed gives String.Empty.
        /// </summary>
        internal static string GetLanguageNameFromCode(string languageCode)
        {
            switch (languageCode)
            {
                case "el":
                    return ResourceManager.GetString("mainForm.caption.greek");
                case "hr":
                    return ResourceManager.GetString("mainForm.caption.croatian");
                case "hu":
                    return ResourceManager.GetString("mainForm.caption.hungarian");
                case "pl":
                    return ResourceManager.GetString("mainForm.caption.polish");
                case "ru":
                    return ResourceManager.GetString("mainForm.caption.russian");
                case "sl":
                    return ResourceManager.GetString("mainForm.caption.slovenian");
                case "tr":
                    return ResourceManager.GetString("mainForm.caption.turkish");

                case "it":
                    return ResourceManager.GetString("mainForm.caption.italian");
                case "fr":
                    return ResourceManager.GetString("mainForm.caption.french");
                case "en":
                    return ResourceManager.GetString("mainForm.caption.english");
                case "de":
                    return ResourceManager.GetString("mainForm.caption.german");
                case "es":
                    return ResourceManager.GetString("mainForm.caption.spanish");
                case "nl":
                    return ResourceManager.GetString("mainForm.caption.flemish");
                case "pt":
                    return ResourceManager.GetString("mainForm.caption.portuguese");
                case "ar":
                    return ResourceManager.GetString("mainForm.caption.arabic");

                case "zh-CN":
                    return ResourceManager.GetString("mainForm.caption.simplifiedChinese");

                case "zh-TW":
                    return ResourceManager.GetString("mainForm.caption.traditionalChinese");

                case "ca":
                    return ResourceManager.GetString("mainForm.caption.catalan");

                case "eu":
                    return ResourceManager.GetString("mainForm.caption.basque");

                case "gl":
                    return ResourceManager.GetString("mainForm.caption.galician");

                default:
                    return String.Empty;
            }
        }


        internal static void GetAppAttributes(Hashtable appAttributesHT)
        {
            // A key that is missing gives null here. A value that is not a string makes the cast
            // throw InvalidCastException.
            AppAttributes.Link = (String)appAttributesHT["link"];
            AppAttributes.Brand = (String)appAttributesHT["brand"];
            AppAttributes.SoftwareFriendlyName = (String)appAttributesHT["softwareFriendlyName"];
            AppAttributes.AppLanguages = (String)appAttributesHT["appLanguages"];
            AppAttributes.ImagePath = (String)appAttributesHT["nothingImagePath"];

            // Unboxing throws if "askUserWhenClosing" is missing, which gives null, or if the
            // value is not a Boolean.
            AskUserWhenClosing = (Boolean)appAttributesHT["askUserWhenClosing"];
        }

        internal static String GetString(String key)
        {
            return ResourceManager.GetString(key);
        }

        internal static Janus.Windows.UI.InheritableBoolean GetJanusBool(Boolean value)
        {
            // Maps only to True or False, never to an inherited value.
            return (value? Janus.Windows.UI.InheritableBoolean.True : Janus.Windows.UI.InheritableBoolean.False);
        }

        /// <summary>
        /// Returns true only when the user answers Yes. The caption shows the friendly name with
        /// underscores turned into spaces, so "My_App" becomes "My App".
        /// </summary>
        internal static Boolean AskUserCloseApp()
        {
            if (!AskUserWhenClosing) return true;
            //Application exit 
            DialogResult result = MessageBox.Show(GetString("mainForm.message.confirmExit"),
                                                  AppAttributes.SoftwareFriendlyName.Replace('_', ' '),
                                                  MessageBoxButtons.YesNo,
                                                  MessageBoxIcon.Exclamation);

            return (result == DialogResult.Yes);
        }
    }
}
