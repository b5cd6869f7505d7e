using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace CalraVia.Core.Resources
{
    /// <summary>
    /// A string table of one language, read from text in the .restext form:
    /// one "key=value" a line, lines starting with '#' or ';' are comments,
    /// \n \t \\ in a value stand for a new line, a tab and a backslash.
    /// </summary>
    public class TxtResourceManager
    {
        #region Fields

        private readonly Dictionary<string, string> _strings = new Dictionary<string, string>();

        #endregion

        #region Constructors

        public TxtResourceManager(TextReader reader)
        {
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                line = line.Trim();
                if (line.Length == 0 || line[0] == '#' || line[0] == ';')
                {
                    continue;
                }

                int eq = line.IndexOf('=');
                if (eq <= 0)
                {
                    continue;
                }

                _strings[line.Substring(0, eq).Trim()] = Unescape(line.Substring(eq + 1).Trim());
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// When set, GetString gives the text identifiers (keys) instead of the texts
        /// </summary>
        public bool TextID { get; set; }

        #endregion

        #region Public Methods

        /// <summary>
        /// The text of a key, the key itself when TextID is set, null when the table has no such key
        /// </summary>
        public string GetString(string key)
        {
            if (TextID)
            {
                return key;
            }

            string value;
            return _strings.TryGetValue(key, out value) ? value : null;
        }

        #endregion

        #region Private Methods

        private static string Unescape(string value)
        {
            if (value.IndexOf('\\') < 0)
            {
                return value;
            }

            StringBuilder sb = new StringBuilder(value.Length);
            for (int i = 0; i < value.Length; i++)
            {
                char c = value[i];
                if (c == '\\' && i + 1 < value.Length)
                {
                    i++;
                    switch (value[i])
                    {
                        case 'n': sb.Append('\n'); break;
                        case 'r': sb.Append('\r'); break;
                        case 't': sb.Append('\t'); break;
                        default: sb.Append(value[i]); break;
                    }
                }
                else
                {
                    sb.Append(c);
                }
            }
            return sb.ToString();
        }

        #endregion
    }
}
