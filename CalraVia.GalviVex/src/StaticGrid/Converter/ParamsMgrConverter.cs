/*
 * Converts between a Parameter's stored value and the text shown in the grid, choosing the rule
 * from the parameter's type read from the context's Instance. Track bars scale by a text-to-value
 * ratio and may show a percent sign. List types translate between item values and their text or
 * localized tag, and plugins show their description. Remaining types pass the value's string
 * through. For list types it also supplies the items' values as standard values, which ConvertTo
 * then renders as text.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Text;
using CalraVia.GalviVex.Model;
using System.Globalization;
using CalraVia.GalviVex.Localization;

namespace CalraVia.GalviVex.StaticGrid.Converter
{
    public class ParamsMgrConverter : TypeConverter
    {
        public override bool CanConvertFrom(System.ComponentModel.ITypeDescriptorContext context, System.Type sourceType)
        {
            // Every source type is accepted; ConvertFrom does the work by parameter type.
            return true;
        }

        public override object ConvertFrom(System.ComponentModel.ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            // The instance must be a Parameter: otherwise the as-cast gives null and reading
            // par.Type throws NullReferenceException.
            Parameter par = context.Instance as Parameter;
            object result = value;

            if (par.Type == ModelEntityType.TrackBar)
            {
                Console.WriteLine("[ParamsMgrConverter][ConvertFrom] IN  = {0}", result);
                if (par.TrackBarIsPercentage)
                {
                    // Only the % sign is removed, so "40%" becomes "40".
                    result = result.ToString().Replace("%", "");
                }
                // The text is divided by the ratio and truncated to int, the inverse of ConvertTo.
                // With ratio 0.5, "40" gives 80; with ratio 3, "10" gives 3.33, truncated to 3.
                // float.Parse uses the current culture because none is passed, and non-numeric
                // text throws FormatException.
                result = ((int)(float.Parse(result.ToString()) / par.TrackBarTextValueRatio)).ToString();
                Console.WriteLine("[ParamsMgrConverter][ConvertFrom] OUT = {0}", result);
                return result;
            }
            else if (par.Type == ModelEntityType.TagList)
            {
                string test;
                test = value.ToString();
                foreach (ListItem li in par.List)
                {
                    // Tag lists compare the edited text with each item's tag as localized now, so
                    // a match depends on the current language. Text that matches no item is
                    // returned unchanged.
                    if (test.Equals(Localize.GetString(li.Tag)))
                    {
                        result = li.Value;
                        break;
                    }
                }
                return result;
            }
            else if (par.Type == ModelEntityType.NumericList || par.Type == ModelEntityType.List)
            {
                foreach (ListItem li in par.List)
                {
                    // Plain and numeric lists compare against the item's Text instead, and the
                    // first match wins.
                    if (value.ToString().Equals(li.Text))
                    {
                        result = li.Value;
                        break;
                    }
                }
                return result;
            }

            return result;
        }

        public override bool CanConvertTo(System.ComponentModel.ITypeDescriptorContext context, System.Type destinationType)
        {
            return true;
        }

        public override object ConvertTo(System.ComponentModel.ITypeDescriptorContext context, CultureInfo culture, object value, System.Type destinationType)
        {
            // A null value becomes an empty string for the pass-through types.
            string outValue = string.Empty;
            if (value != null)
            {
                outValue = value.ToString();
            }
            Parameter par = context.Instance as Parameter;

            switch (par.Type)
            {
                case ModelEntityType.Undefined:
                case ModelEntityType.Int:
                case ModelEntityType.Float:
                case ModelEntityType.String:
                case ModelEntityType.Date:
                case ModelEntityType.Time:
                case ModelEntityType.DateTime:
                case ModelEntityType.PwdOpen:
                case ModelEntityType.NumericRange:
                    return outValue;

                case ModelEntityType.TagList:
                    foreach (ListItem li in par.List)
                    {
                        // Values are compared as strings, so a stored int 2 matches an item value
                        // "2". With no match, the raw value string is shown.
                        if (value != null && value.ToString().Equals(li.Value.ToString()))
                        {
                            outValue = Localize.GetString(li.Tag);
                            break;
                        }
                    }
                    return outValue;

                case ModelEntityType.List:
                case ModelEntityType.NumericList:
                    foreach (ListItem li in par.List)
                    {
                        if (value != null && value.ToString().Equals(li.Value.ToString()))
                        {
                            outValue = li.Text;
                            break;
                        }
                    }
                    return outValue;

                case ModelEntityType.Plugin:
                    // Plugin parameters show the plugin's description whatever the value is, or
                    // nothing when no plugin is set.
                    if (par.Plugin == null) return string.Empty;
                    return par.Plugin.GetDescription();

                case ModelEntityType.EditorScenari:
                    // The value itself is used as the localization key.
                    return Localize.GetString(outValue);

                case ModelEntityType.TrackBar:
                    System.Console.WriteLine("[ParamsMgrConverter][ConvertTo] IN  = {0}", outValue);
                    string result = string.Empty;
                    int signal;
                    // The inverse of ConvertFrom: the value is multiplied by the ratio and
                    // truncated, then % is appended for percentage track bars, so 80 with ratio
                    // 0.5 shows "40%". A null value reaches float.Parse as an empty string and
                    // throws FormatException.
                    signal = (int)(float.Parse(outValue) * par.TrackBarTextValueRatio);
                    if (par.TrackBarIsPercentage)
                    {
                        result = string.Format("{0}%", signal);
                    }
                    else
                    {
                        result = signal.ToString();
                    }
                    System.Console.WriteLine("[ParamsMgrConverter][ConvertTo] OUT = {0}", result);
                    return result;
                    
                default:
                    return outValue;
            }
        }

        public override bool GetStandardValuesSupported(System.ComponentModel.ITypeDescriptorContext context)
        {
            // Only the three list types offer standard values; the cases returning false behave
            // the same as the default.
            if (context.Instance == null) return false;
            Parameter par = context.Instance as Parameter;
            switch (par.Type)
            {
                case ModelEntityType.Int:
                case ModelEntityType.Float:
                case ModelEntityType.String:
                case ModelEntityType.Date:
                case ModelEntityType.Time:
                case ModelEntityType.DateTime:
                case ModelEntityType.PwdOpen:
                case ModelEntityType.Plugin:
                case ModelEntityType.NumericRange:
                case ModelEntityType.TrackBar:
                    return false;
                case ModelEntityType.List:
                case ModelEntityType.TagList:
                case ModelEntityType.NumericList:
                    return true;
                default:
                    return false;
            }
        }

        public override TypeConverter.StandardValuesCollection GetStandardValues(System.ComponentModel.ITypeDescriptorContext context)
        {
            if (context.Instance == null) return null;
            Parameter par = context.Instance as Parameter;
            switch (par.Type)
            {
                case ModelEntityType.List:
                case ModelEntityType.TagList:
                case ModelEntityType.NumericList:
                    List<object> values = new List<object>();
                    foreach (ListItem li in par.List)
                    {
                        // The standard values are the items' stored values, not their text;
                        // ConvertTo turns each one into display text.
                        values.Add(li.Value);
                    }
                    return new TypeConverter.StandardValuesCollection(values.ToArray());
                default:
                    return null;
            }
        }
    }
}
