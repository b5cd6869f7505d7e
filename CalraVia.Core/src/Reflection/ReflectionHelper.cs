using System.Reflection;

namespace CalraVia.Core.Reflection
{
    /// <summary>
    /// Sets members of objects by name
    /// </summary>
    public static class ReflectionHelper
    {
        /// <summary>
        /// Sets the public property of that name when the object has a writable one; returns whether it did
        /// </summary>
        public static bool SetProperty(object obj, string propertyName, object value)
        {
            if (obj == null || string.IsNullOrEmpty(propertyName))
            {
                return false;
            }
            PropertyInfo property = obj.GetType().GetProperty(propertyName, BindingFlags.Public | BindingFlags.Instance);
            if (property == null || !property.CanWrite)
            {
                return false;
            }
            property.SetValue(obj, value, null);
            return true;
        }
    }
}
