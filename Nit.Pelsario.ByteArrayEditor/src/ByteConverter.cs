using System;
using System.ComponentModel;
using System.Globalization;

namespace Nit.Pelsario.ByteArrayEditor
{
    /// <summary>
    /// Shows a frame byte (FT) in a PropertyGrid as two hex digits and reads it back.
    /// </summary>
    public class ByteConverter : System.ComponentModel.ByteConverter
    {
        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(string) && value is byte)
                return ((byte)value).ToString("X2");
            return base.ConvertTo(context, culture, value, destinationType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            if (value is string)
                return Convert.ToByte(((string)value).Trim(), 16);
            return base.ConvertFrom(context, culture, value);
        }
    }
}
