using System;
using System.Collections.Generic;
using CalraVia.Core.Resources;
using CalraVia.GalviVex.Model;
using System.IO;
using CalraVia.GUI.Template.v2;
using System.Reflection;
using System.Diagnostics;
using CalraVia.Core.Validation;
using ProjectsValidity = CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.Plugins.Common.Reflection;


namespace CalraVia.GalviVex.Utility
{
    /// <summary>
    /// Shared util methods for GalviVex plugin set
    /// </summary>
    internal static class GalviVexUtility
    {
        internal const string PROJECTNAME = "GalviVex";

        internal static TxtResourceManager GetResourceManager(string langCode)
        {
            return LanguageManager.InitLanguage("GalviVex.Resources",
                                                string.Format("GalviVex.strings.{0}", langCode),
                                                langCode,
                                                Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
        }


        private static BTThemeParser _tp;
        internal static BTThemeParser ThemeParser
        {
            get { return GalviVexUtility._tp; }
            set { GalviVexUtility._tp = value; }
        }
        /// <summary>
        /// This method converts a type in string format into
        /// the corrisponding ModelEntityType
        /// </summary>
        /// <param name="type"></param>
        /// <returns></returns>
        internal static ModelEntityType ConvertType(string type)
        {
            switch (type.ToLower().Trim())
            {
                case "int": return ModelEntityType.Int;
                case "float": return ModelEntityType.Float;
                case "string": return ModelEntityType.String;
                case "date": return ModelEntityType.Date;
                case "time": return ModelEntityType.Time;
                case "datetime": return ModelEntityType.DateTime;
                case "list": return ModelEntityType.List;
                case "taglist": return ModelEntityType.TagList;
                case "numericlist": return ModelEntityType.NumericList;
                case "pwdopen": return ModelEntityType.PwdOpen;
                case "plugin": return ModelEntityType.Plugin;
                case "numericrange": return ModelEntityType.NumericRange;
                case "editorscenari": return ModelEntityType.EditorScenari;
                case "trackbar": return ModelEntityType.TrackBar;
                default: return ModelEntityType.Undefined;
            }
        }

        /// <summary>
        /// Converts the more generic status in a to the 
        /// more specific status of a parameter or category
        /// </summary>
        /// <param name="severity"></param>
        /// <returns></returns>
        internal static EntityStatus ConvertSeverityToEntityStatus(ProjectsValidity.Severity severity)
        {
            ProjectsValidity.Severity s = severity;
            switch (s)
            {
                case ProjectsValidity.Severity.Warnings:
                    return EntityStatus.Warning;
                case ProjectsValidity.Severity.Errors:
                case ProjectsValidity.Severity.Bitter:
                    return EntityStatus.Error;
                default:
                    return EntityStatus.Ok;
            }
        }

        /// <summary>
        /// The language code selected in the MBW, from the caller application 
        /// </summary>
        internal static string LangCode { get; set; }
        /// <summary>
        /// The log level to apply 
        /// </summary>
        internal static int LogLevel { get; set; }
        /// <summary>
        /// Should the language class show the code if the string is not translated?
        /// </summary>
        internal static bool TextId { get; set; }


        /// <summary>
        /// This is the application name to use on log bootstrap
        /// </summary>
        internal static string ApplicationName { get; set; }

		/// <summary>
		/// To help reflect core assembly without the need for explicit reference to it in this assembly 
		/// </summary>
        internal static PluginReflectionHelper PluginsHelper { get; set; }

        /// <summary>
        /// This method gets the parameters to send to plugins from
        /// the caller application
        /// </summary>
        /// <returns></returns>
        internal static Dictionary<string, object> GetPluginParametersFromCaller()
        {
            return new Dictionary<string, object>() { { "language", LangCode }, { "textId", TextId }, { "logLevel", LogLevel } };
        }


    }
}
