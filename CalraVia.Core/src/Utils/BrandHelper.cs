/*
 * Compares a brand string with three fixed brand names; each public check passes its name to one
 * shared comparison that trims the brand and ignores case.
 */
using System;

namespace CalraVia.Core.Utils
{
    /// <summary>
    /// Tells which brand the application runs under (the appParams brand)
    /// </summary>
    public static class BrandHelper
    {
        public static bool IsBrandCalraVia(string brand)
        {
            return IsBrand(brand, "CalraVia");
        }

        public static bool IsBrandCalberix(string brand)
        {
            return IsBrand(brand, "Calberix");
        }

        public static bool IsBrandVeldenia(string brand)
        {
            return IsBrand(brand, "Veldenia");
        }

        private static bool IsBrand(string brand, string name)
        {
            // A null brand gives false, not an exception; for example " calravia " matches
            // "CalraVia" after trimming.
            return brand != null && String.Equals(brand.Trim(), name, StringComparison.OrdinalIgnoreCase);
        }
    }
}
