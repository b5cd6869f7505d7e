/*
 * Keeps lists of extra-file items for a project, for download, for upload, for firmware update and
 * a default set, and turns them into the forms the protocol layer takes. Items are added to one
 * list through the Add methods. The static helpers then search a list for a directory, build a
 * semicolon-separated pattern, pick out the mandatory directories, or convert items into
 * BTFileInfo entries and into ExtraFileRule objects with receive or transmit actions. Instance
 * wrappers bind each helper to one of the lists.
 */
using System;
using System.Collections.Generic;
using CalraVia.Protocol.ProtocolManager.Parameters;
using CalraVia.Core.FileManagement;

namespace CalraVia.GUIDirector.Utilities
{
    internal class ExtraFilesWithRules 
    {
        internal string ProjectXmlDir { get; set; }

        internal List<ExtraItem> ProjectExtras { get; set; }

        internal List<ExtraItem> DownloadExtras { get; set; }

        internal List<ExtraItem> UploadExtras { get; set; }

        internal List<ExtraItem> FwUpdateExtras { get; set; }

        internal List<ExtraItem> DefaultExtras { get; set; }


        #region CONSTRUCTORS

        /// <summary>
        /// Every list starts empty, not null, so the helpers can iterate them before anything is
        /// added; ProjectXmlDir stays null until it is set.
        /// </summary>
        internal ExtraFilesWithRules()
        {
            ProjectXmlDir = null;
            ProjectExtras = new List<ExtraItem>();
            DownloadExtras = new List<ExtraItem>();
            UploadExtras = new List<ExtraItem>();
            FwUpdateExtras = new List<ExtraItem>();
            DefaultExtras = new List<ExtraItem>();
        }

        #endregion
        #region GET AND SET METHODS

        internal void AddProjectExtra (ExtraItem item)
        {
            ProjectExtras.Add(item);
        }

        internal void AddDownloadExtra(ExtraItem item)
        {
            DownloadExtras.Add(item);
        }

        internal void AddUploadExtra(ExtraItem item)
        {
            UploadExtras.Add(item);
        }

        internal void AddFwUpdateExtra(ExtraItem item)
        {
            FwUpdateExtras.Add(item);
        }

        internal void AddDefaultExtra(ExtraItem item)
        {
            DefaultExtras.Add(item);
        }

        internal bool ProjectExtraListContainsDir(string dir)
        {
            return DoesExtraListContainsDir(ProjectExtras, dir);
        }

        internal bool DownloadExtraListContainsDir(string dir)
        {
            return DoesExtraListContainsDir(DownloadExtras, dir);
        }

        internal bool FWUpdateExtraListContainsDir(string dir)
        {
            return DoesExtraListContainsDir(FwUpdateExtras, dir);
        }

        internal string GetProjectExtraListPattern()
        {
            return GetExtraListPattern(ProjectExtras);
        }

        internal List<string> GetProjectMandatoryDirs()
        {
            return GetMandatoryDirs(ProjectExtras);
        }

        #endregion
        #region UTILITY METHODS

        
        /// <summary>
        /// Uses case-sensitive string Equals and keeps scanning after a match. An item with a null
        /// Dir throws NullReferenceException.
        /// </summary>
        public static bool DoesExtraListContainsDir(List<ExtraItem> list, string dir)
        {
            bool rValue = false;
            list.ForEach((extraItem) =>
            {
                if (extraItem.Dir.Equals(dir))
                {
                    rValue = true;
                }
            });
            return rValue;
        }

        /// <summary>
        /// For example, items with Dir "a" and "b" give "a.xtz;b.xtz", and an empty list gives an
        /// empty string.
        /// </summary>
        public static string GetExtraListPattern(List<ExtraItem> list)
        {
            string retValue = String.Empty;
            list.ForEach((extraItem) =>
            {
                string resItem = string.Format("{0}.xtz", extraItem.Dir);
                if (string.IsNullOrEmpty(retValue))
                {
                    retValue = resItem;
                }
                else
                {
                    retValue = string.Format("{0};{1}", retValue, resItem);
                }
            });
            return retValue;
        }
        
        /// <summary>
        /// Keeps list order; the result is empty when no item is mandatory.
        /// </summary>
        public static List<string> GetMandatoryDirs(List<ExtraItem> list)
        {
            List<string> rList = new List<string>();
                list.ForEach((extraItem) =>
                    {
                        if (extraItem.Mandatory)
                            rList.Add(extraItem.Dir);
                    });
                return rList;
        }

        internal List<BTFileInfo> GetBTFileInfoListForUpload()
        {
            return GetBTFileInfoListForUpload(UploadExtras);
        }

        /// <summary>
        /// Each BTFileInfo gets only the directory, inside a new ExtraXmlInfo; the other fields of
        /// the item are not carried over.
        /// </summary>
        internal static List<BTFileInfo> GetBTFileInfoListForUpload(List<ExtraItem> list)
        {
            List<BTFileInfo> rList = new List<BTFileInfo>();
            list.ForEach((extraItem) =>
                {
                    BTFileInfo file = new BTFileInfo();
                    file.ExtraXmlInfo = new ExtraXmlInfo();
                    file.ExtraXmlInfo.Dir = extraItem.Dir;
                    rList.Add(file);
                });
            return rList;
        }

        internal List<ExtraFileRule> GetRulesForUpload()
        {
            return GetUploadRules(UploadExtras);
        }

        internal List<ExtraFileRule> GetRulesForDownload()
        {
            return GetDownloadRules(DownloadExtras);
        }

        /// <summary>
        /// Firmware-update extras use the transmit form of the rules, the same as download.
        /// </summary>
        internal List<ExtraFileRule> GetRulesForFWUpdate()
        {
            return GetDownloadRules(FwUpdateExtras);
        }

        internal static List<ExtraFileRule> GetUploadRules(List<ExtraItem> list)
        {
            List<ExtraFileRule> rList = new List<ExtraFileRule>();
            list.ForEach((extraItem) =>
            {
                // The integer Action goes through its decimal string, which Enum.Parse reads as a
                // numeric value, so Action 2 becomes the RxActionVal whose value is 2. A number
                // with no defined member still parses, giving an undefined enum value.
                ExtraFileRule.RxActionVal actionVal = (ExtraFileRule.RxActionVal)Enum.Parse(typeof(ExtraFileRule.RxActionVal), extraItem.Action.ToString());
                ExtraFileRule rule = new ExtraFileRule(extraItem.Dir, actionVal);
                // Only the directories of the direct dependants are added; their own dependants
                // are not followed.
                foreach (var dependentItem in extraItem.DependantItems)
                    rule.AddDependecy(dependentItem.Dir);
                rList.Add(rule);
            });
            return rList;
        }
        internal static List<ExtraFileRule> GetDownloadRules(List<ExtraItem> list)
        {
            List<ExtraFileRule> rList = new List<ExtraFileRule>();
            list.ForEach((extraItem) =>
            {
                ExtraFileRule.TxActionVal actionVal = (ExtraFileRule.TxActionVal)Enum.Parse(typeof(ExtraFileRule.TxActionVal), extraItem.Action.ToString());
                // The transmit rule also carries the ConfDependant flag of the item.
                ExtraFileRule rule = new ExtraFileRule(extraItem.Dir, actionVal, extraItem.ConfDependant);
                foreach (var dependentItem in extraItem.DependantItems)
                    rule.AddDependecy(dependentItem.Dir);
                rList.Add(rule);
            });
            return rList;
        }


        #endregion
    }
}
