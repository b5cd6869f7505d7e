using System.Globalization;

namespace CalraVia.Protocol.ProtocolManager.Model.Tests
{
    /// <summary>
    /// A parameter of a test, written to the device before the test starts: the number itself
    /// (NumericRange) or the index of the text in the admitted list (StringCollection).
    /// </summary>
    public class TestParameter
    {
        #region Fields

        private string _value;

        #endregion

        public TestParameter(string id, string description, ParameterType parameterType, string value)
        {
            Id = id;
            Description = description;
            ParameterType = parameterType;
            AdmittedVal = new AdmittedValues();
            _value = value;
        }

        #region Properties

        public string Id { get; private set; }

        public string Description { get; private set; }

        public ParameterType ParameterType { get; private set; }

        public AdmittedValues AdmittedVal { get; private set; }

        #endregion

        #region Public methods

        public string GetValueToDisplay()
        {
            return _value;
        }

        public void SetValue(string value)
        {
            _value = value;
        }

        /// <summary>The value as the device's register takes it.</summary>
        internal ushort ToRegister()
        {
            if (ParameterType == ParameterType.StringCollection)
            {
                return (ushort)AdmittedVal.CollectionValue.IndexOf(_value);
            }
            return ushort.Parse(_value, CultureInfo.InvariantCulture);
        }

        #endregion
    }
}
