using System.Collections;

namespace calravia.common.babelfishreader.parse
{
    /// <summary>
    /// The key configuration values (name -> value) of a BabelFish object.
    /// </summary>
    public class KeyConfObjectList
    {
        #region Private Members
        private readonly Hashtable _keyConfObjectHashtable = new Hashtable();
        #endregion

        #region Properties
        /// <summary>
        /// Key configuration values, by name (values are strings).
        /// </summary>
        public Hashtable KeyConfObjectHashtable
        {
            get { return _keyConfObjectHashtable; }
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Value of a key configuration, null when the object has none by that name.
        /// </summary>
        public string getKeyConfValue(string key)
        {
            return getKeyConfValue(key, null);
        }

        /// <summary>
        /// Value of a key configuration, defaultValue when the object has none by that name.
        /// </summary>
        public string getKeyConfValue(string key, string defaultValue)
        {
            if (_keyConfObjectHashtable.ContainsKey(key))
                return (string)_keyConfObjectHashtable[key];

            return defaultValue;
        }
        #endregion
    }
}
