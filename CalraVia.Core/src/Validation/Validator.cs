using System.Text.RegularExpressions;

namespace CalraVia.Core.Validation
{
    /// <summary>
    /// Format checks on device settings.
    /// </summary>
    public static class Validator
    {
        #region Fields

        // six hexadecimal pairs separated all by ':' or all by '-'
        private static readonly Regex _macAddressRegex = new Regex("^[0-9A-Fa-f]{2}([:-])[0-9A-Fa-f]{2}(\\1[0-9A-Fa-f]{2}){4}\\z");

        // printable ASCII without blanks
        private static readonly Regex _openPasswordRegex = new Regex("^[\\x21-\\x7E]+\\z");

        #endregion

        #region Methods

        /// <summary>
        /// True if the value is a MAC address written as six hexadecimal pairs (AA:BB:CC:DD:EE:FF or AA-BB-CC-DD-EE-FF).
        /// </summary>
        public static bool CheckMacAddress(string macAddress)
        {
            return macAddress != null && _macAddressRegex.IsMatch(macAddress);
        }

        /// <summary>
        /// True if the open password is not empty and holds only printable ASCII characters without blanks.
        /// </summary>
        public static bool CheckOpenPassword(string password)
        {
            return password != null && _openPasswordRegex.IsMatch(password);
        }

        #endregion
    }
}
