// Part of the device stand-ins on a serial line (stubs/PIDevice, stubs/ModbusDevice, stubs/M16CDevice),
// compiled into each: the next byte from the device's end of the line, read through the port's
// timeouts until the stand-in stops.
using System;
using System.IO;
using System.IO.Ports;

namespace SerialDevice
{
    internal static class DeviceLine
    {
        internal static byte Next(SerialPort port, Func<bool> stop)
        {
            while (!stop())
            {
                try
                {
                    return (byte)port.ReadByte();
                }
                catch (TimeoutException)
                {
                }
            }
            throw new EndOfStreamException();
        }
    }
}
