/*
 * Static helpers for the SDC layout. They parse width strings into a number and a WidthType, and
 * size SplitContainer splitters from a column's fixed or percentage start size. They also merge
 * description hashtables, look up steps by index, and filter components down to those that handle
 * validation. A theme parser is kept in a static property that other code sets and reads.
 */
using System;
using System.Text;
using System.Windows.Forms;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

using CalraVia.GUI.Template.v2;
using CalraVia.Core;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Resources;

using CalraVia.SdcComponent;
using CalraVia.SdcComponent.Interfaces;



using CalraVia.SDC.Model;
using CalraVia.SDC.Localization;

namespace CalraVia.SDC.Utility
{
    internal class SDCUtility
    {

        private const string SDC_XML_PIXEL = "px";
        private const string SDC_XML_PERCENTUAGE = "%";

        #region Internal methods

        internal static WidthType GetWidthAndType(string stringWidth, out int width)
        {
            // The px suffix is checked first: the suffix text is stripped and the rest must parse
            // as an integer, so "120px" gives 120 and Fixed.
            if ((stringWidth.EndsWith(SDC_XML_PIXEL)) && (Int32.TryParse(stringWidth.Replace(SDC_XML_PIXEL, string.Empty), out width)))
                return WidthType.Fixed;
            if ((stringWidth.EndsWith(SDC_XML_PERCENTUAGE)) && (Int32.TryParse(stringWidth.Replace(SDC_XML_PERCENTUAGE, string.Empty), out width)))
                return WidthType.Percentuage;

            // A string with neither suffix, or with a body that isn't a number such as "abcpx",
            // ends here with a localized error.
            throw new BTException(string.Format(Localize.GetString("err.WidthNotCorrect"), stringWidth));
        }


        private static BTThemeParser _tp;
        internal static BTThemeParser TP { get { return _tp; } set { _tp = value; } }

        /// <summary>
        /// Retrive a teps from the stepslist given the index
        /// </summary>
        /// <param name="index">the index of the queried step</param>
        /// <param name="stepList">the StepList</param>
        /// <returns>the requested step</returns>
        internal static Model.Step GetStepFromIndex(int index, List<Step> stepList)
        {
            var steps = stepList.Where(step => step.Index == index);
            List<Step> li = steps.ToList<Step>();
            // Returns the first step whose Index matches; if no step matches, indexing the empty
            // list throws.
            return li[0];
        }


        internal static void RemoveSplitControlControls(SplitContainer c)
        {
            c.Panel1.Controls.Clear();
            c.Panel2.Controls.Clear();
        }

        internal static void FormatSplitContainer(SplitContainer c, SplitterColumn column, int parentWidth)
        {
            int splitterDistance;

            if (column.WType == WidthType.Fixed)
            {
                splitterDistance = column.Panel1StartSize;
            }
            else
            {
                // A percentage scales the parent width: a parentWidth of 800 at 25 gives
                // 800*25/100 = 200, with integer division truncating any remainder.
                splitterDistance = (parentWidth * column.Panel1StartSize) / 100;
            }

            c.SplitterDistance = splitterDistance;
            c.SplitterWidth = 4;
        }

        internal static TxtResourceManager GetResourceManager(string langCode)
        {
            return LanguageManager.InitLanguage("SDC.Resources",
                String.Format("SDC.strings.{0}", langCode),
                langCode);
        }

        internal static Hashtable MergeLeafDescriptionHashtable(Hashtable ht1, Hashtable ht2)
        {
            // ht1 itself is changed and returned, not a copy; a null ht2 returns ht1 unchanged.
            Hashtable ret = ht1;
            if (ht2 != null)
            {
                // For a shared key the lists are appended, so ["a"] and ["b"] become ["a","b"].
                foreach (DictionaryEntry entry in ht2)
                {
                    // If key is already present add all the entries of valueList
                    if (ret.ContainsKey(entry.Key))
                        (ret[entry.Key] as List<string>)
                            .AddRange(entry.Value as List<string>);
                    else
                        ret.Add(entry.Key, entry.Value);
                }
            }
            return ret;
        }

        internal static List<IManageValidationResult> GetComponentsThatManageValidation(List<SDCComponent> startList)
        {
            // Keeps only the components that implement IManageValidationResult, in their original
            // order, cast to that interface.
            var fliteredList = startList.Where((item) => item is IManageValidationResult)
                .Select((item) => item as IManageValidationResult);

            return fliteredList.ToList<IManageValidationResult>();
        }

        #endregion






    }
}
