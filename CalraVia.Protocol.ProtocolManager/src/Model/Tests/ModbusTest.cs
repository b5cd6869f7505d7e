using Calravia.ModBusLibrary;

namespace CalraVia.Protocol.ProtocolManager.Model.Tests
{
    /// <summary>
    /// A test of a Modbus device; OP_LAUNCH_MODBUS_TEST runs it and sets TestResult.
    /// </summary>
    public class ModbusTest : Test
    {
        public ModbusTest(ushort id, string name, string description)
            : base(id, name, description)
        {
        }

        public Library.enErrorSendTest TestResult { get; internal set; }
    }
}
