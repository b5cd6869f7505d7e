/*
 * Checks one value at a time against a ModelEntity's rules and turns a failure into an error
 * ValidityItem. DoFormalCheck treats a blank value, or the ValueNotSet marker text, as a mandatory
 * check only; any other value goes through CheckType, which uses CheckRange for numeric ranges,
 * and then CheckRegExp. SetResult builds the item and, when asked, writes the status and the item
 * back onto the entity, which is how DoFormalChecks records results for the whole model.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex
{
    /// <summary>
    /// Formal checks of the values of parameters and grid cells: mandatory, type (with the range of numeric ranges)
    /// and regular expression. A failed check gives a validity item (error) on the entity's leaf.
    /// </summary>
    internal static class ValidatorManager
    {
        internal static void DoFormalChecks(Entities model)
        {
            foreach (ModelEntity ntt in model.GetAllModelEntities())
            {
                ValidityItem item;
                // The returned flag and item are discarded; the results stay on each entity
                // because setEntityStatus is true.
                DoFormalCheck(ntt, ntt.Value, model.LocalizationStrings, out item, true);
            }
        }

        internal static bool DoFormalCheck(ModelEntity ntt, object value, List<string> locStrings, out ValidityItem item)
        {
            return DoFormalCheck(ntt, value, locStrings, out item, true);
        }

        internal static bool DoFormalCheck(ModelEntity ntt, object value, List<string> locStrings, out ValidityItem item, bool setEntityStatus)
        {
            string message = null;
            string text = value == null ? string.Empty : value.ToString();
            bool valid;
            // Whitespace-only text counts as empty, so an optional field holding spaces passes
            // without a type check.
            if (text.Trim().Length == 0 || text == "GalviVex.ValueNotSet")
            {
                valid = !ntt.Mandatory;
                if (!valid)
                {
                    message = Localize.GetString("err.MandatoryValue");
                }
            }
            else
            {
                // && stops at a type failure and keeps its message; when the type check passes,
                // CheckRegExp sets message again, to null if it passes too.
                valid = CheckType(ntt, text, out message) && CheckRegExp(ntt, text, out message);
            }
            return SetResult(ntt, valid, message, out item, setEntityStatus);
        }

        /// <summary>
        /// Skips the mandatory and type checks, so an empty value is tested against the pattern as
        /// it is.
        /// </summary>
        internal static bool DoRegExpCheckOnly(ModelEntity ntt, string value, out ValidityItem item, bool setEntityStatus)
        {
            string message;
            bool valid = CheckRegExp(ntt, value, out message);
            return SetResult(ntt, valid, message, out item, setEntityStatus);
        }

        internal static bool CheckType(ModelEntity ntt, object value, out string message)
        {
            message = null;
            string text = value == null ? string.Empty : value.ToString();
            switch (ntt.Type)
            {
                case ModelEntityType.Int:
                case ModelEntityType.NumericRange:
                    long l;
                    // Invariant culture with NumberStyles.Integer: "42" and "-7" pass, while
                    // "1,000" and "4.0" fail.
                    if (!long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out l))
                    {
                        message = string.Format(Localize.GetString("err.NotAnInteger"), text);
                        return false;
                    }
                    return CheckRange(ntt, l, out message);
                case ModelEntityType.Float:
                    double d;
                    // NumberStyles.Float accepts "3.5" and "1e3" but not "3,5" or "1,000", since
                    // thousands separators are not allowed.
                    if (!double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out d))
                    {
                        message = string.Format(Localize.GetString("err.NotANumber"), text);
                        return false;
                    }
                    return CheckRange(ntt, d, out message);
                case ModelEntityType.Date:
                case ModelEntityType.Time:
                case ModelEntityType.DateTime:
                    DateTime dt;
                    // Dates are only parsed; no range applies to them.
                    if (!DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, out dt))
                    {
                        message = string.Format(Localize.GetString("err.NotADate"), text);
                        return false;
                    }
                    return true;
                // Types not listed here always pass.
                default:
                    return true;
            }
        }

        private static bool CheckRange(ModelEntity ntt, double value, out string message)
        {
            message = null;
            // A missing range, or a range of 0 to 0, means no limit. Example: with range 1 to 10,
            // the text "12" gives 12 > 10 and the out-of-range message; the bounds themselves
            // pass.
            if (ntt.Range == null || (ntt.Range.Min == 0 && ntt.Range.Max == 0))
            {
                return true;
            }
            if (value < ntt.Range.Min || value > ntt.Range.Max)
            {
                message = string.Format(Localize.GetString("err.OutOfRange"), value, ntt.Range.Min, ntt.Range.Max);
                return false;
            }
            return true;
        }

        internal static bool CheckRegExp(ModelEntity ntt, object value, out string message)
        {
            message = null;
            if (string.IsNullOrEmpty(ntt.RegExp))
            {
                return true;
            }
            string text = value == null ? string.Empty : value.ToString();
            // Regex.IsMatch finds the pattern anywhere in the text unless the pattern is anchored,
            // so "[0-9]+" accepts "a1".
            if (Regex.IsMatch(text, ntt.RegExp))
            {
                return true;
            }
            // RegExpMsg is itself a localization key.
            message = string.IsNullOrEmpty(ntt.RegExpMsg) ? Localize.GetString("regExp.defaultErr") : Localize.GetString(ntt.RegExpMsg);
            return false;
        }

        private static bool SetResult(ModelEntity ntt, bool valid, string message, out ValidityItem item, bool setEntityStatus)
        {
            // item stays null on success, so storing it on the entity also clears an earlier
            // error.
            item = null;
            if (!valid)
            {
                item = new ValidityItem();
                item.Severity = Severity.Errors;
                item.Leaf = ntt.Leaf;
                item.ItemValidityDescription = message;
                GridCellEntity cell = ntt as GridCellEntity;
                if (cell != null)
                {
                    item.ItemId = cell.EntityId;
                }
            }
            if (setEntityStatus)
            {
                ntt.ParameterStatus = valid ? EntityStatus.Ok : EntityStatus.Error;
                ntt.FormalValidity = item;
            }
            return valid;
        }
    }
}
