using System.Collections.Generic;

namespace CalraVia.Protocol.ProtocolManager.Model.Tests
{
    /// <summary>
    /// A test that a device runs on request, with its parameters.
    /// </summary>
    public class Test
    {
        public Test(ushort id, string name, string description)
        {
            Id = id;
            Name = name;
            Description = description;
            ParameterList = new List<TestParameter>();
        }

        /// <summary>The number the device knows the test by.</summary>
        public ushort Id { get; private set; }

        public string Name { get; private set; }

        public string Description { get; private set; }

        public List<TestParameter> ParameterList { get; private set; }
    }
}
