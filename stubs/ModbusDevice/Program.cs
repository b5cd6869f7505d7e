// Starts the Modbus device stand-in (see ModbusDeviceStandIn.cs) on a serial line, with the values
// of the sample device description: ModbusDevice <device's end of the line> [address, 1].
// Ends when its standard input ends.
using System;

namespace ModbusDevice
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            byte address = args.Length > 1 ? byte.Parse(args[1]) : (byte)1;
            using (var device = new ModbusDeviceStandIn(args[0], address))
            {
                device.Registers[0] = 0x0100;
                device.Registers[1] = 1;
                device.Registers[10] = 215;
                device.Registers[11] = 40;
                device.Registers[12] = 12000;
                Console.WriteLine("ready");
                while (Console.ReadLine() != null)
                {
                }
            }
        }
    }
}
