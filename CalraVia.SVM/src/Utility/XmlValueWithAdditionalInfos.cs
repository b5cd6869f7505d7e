using System.Collections;

namespace CalraVia.SVM.Utility
{
    /// <summary>
    /// Class to manage Xml values with additional informations
    /// </summary>
    public class XmlValueWithAdditionalInfos
    {
        #region Var


        /// <summary>
        /// Xml node value
        /// </summary>
        private readonly string _value;

        /// <summary>
        /// Hashtable to store additional values
        /// </summary>
        private readonly Hashtable _htAdditionalInfos;

        #endregion

        #region Constructor

        public XmlValueWithAdditionalInfos(string value)
        {
            _value = value;
            _htAdditionalInfos = new Hashtable();
        }

        #endregion

        #region Methods

        /// <summary>
        /// Function to add an additional info to the class
        /// </summary>
        /// <example>
        /// Adding<code>
        /// item.AddAdditionalInfo("num", "1");</code>
        /// 
        /// Where item is an instance of this class
        /// </example>
        /// <param name="key">Key to add</param>
        /// <param name="value">Value to add</param>
        public void AddAdditionalInfo(string key, string value)
        {
            _htAdditionalInfos.Add(key, value);
        }

        /// <summary>
        /// Function to retrieve the value of this class
        /// </summary>
        /// <returns>Value of this class</returns>
        public string GetValue()
        {
            return _value;
        }

        /// <summary>
        /// Function to retrieve an additional info from this class
        /// </summary>
        /// <example>
        /// Retrieving value<code>
        /// item.GetAdditionalValue("additionalInfo");</code>
        /// 
        /// Where item is an instance of this class
        /// </example>
        /// <param name="key">The key of the additional info to retrieve</param>
        /// <returns>The correspective value to the given key</returns>
        public string GetAdditionalValue(string key)
        {
            return (string)_htAdditionalInfos[key];
        }

        #endregion
    }
}
