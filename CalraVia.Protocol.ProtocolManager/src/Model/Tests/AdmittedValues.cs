using System.Collections.Generic;

namespace CalraVia.Protocol.ProtocolManager.Model.Tests
{
    /// <summary>
    /// The values a test parameter admits: Min_Range..Max_Range (NumericRange) or CollectionValue
    /// (StringCollection).
    /// </summary>
    public class AdmittedValues
    {
        public AdmittedValues()
        {
            CollectionValue = new List<string>();
        }

        public int Min_Range { get; set; }

        public int Max_Range { get; set; }

        public List<string> CollectionValue { get; private set; }
    }
}
