// Stand-in for the M16C flash boot loader of a security/access/thermo or access-control unit
// (standard serial I/O mode) on the far end of a serial line (for tests; a pseudo-terminal made by
// socat). It answers what the MC3062xDRV driver stand-ins (stubs/SecurityAccessThermoProject,
// stubs/AccessProject) send it:
// - zero bytes (baud rate sync): no answer; B0 (9600 baud) and B3 (57600 baud): echoed;
// - F5 + address (3 bytes) + 7 + 7 ID bytes: the ID check, verified when the bytes are the unit's Id;
// - 70: status, SRD (bit 7 ready) and SRD1 (bits 2-3: 11 ID verified, 01 ID mismatch, 00 not checked);
// - 41 + address (middle, high) + 256 bytes: the page written into Flash.
using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Linq;
using System.Threading;

namespace M16CDevice
{
    public sealed class M16CDeviceStandIn : IDisposable
    {
        private readonly SerialPort _port;
        private readonly Thread _thread;
        private volatile bool _stop;
        private byte _srd1;

        /// <summary>The unit's ID (7 bytes); a blank unit's is all 0xFF.</summary>
        public byte[] Id { get; set; } = Enumerable.Repeat((byte)0xFF, 7).ToArray();

        /// <summary>Flash contents by byte address, as the pages were written.</summary>
        public Dictionary<int, byte> Flash { get; } = new Dictionary<int, byte>();

        /// <summary>Answers on the port at <paramref name="path"/> (the device's end of the line).</summary>
        public M16CDeviceStandIn(string path)
        {
            _port = new SerialPort(path, 9600, Parity.None, 8, StopBits.One) { ReadTimeout = 200 };
            _port.Open();
            _thread = new Thread(Run) { IsBackground = true };
            _thread.Start();
        }

        private byte Next()
        {
            return SerialDevice.DeviceLine.Next(_port, () => _stop);
        }

        private byte[] Next(int count)
        {
            byte[] bytes = new byte[count];
            for (int i = 0; i < count; i++)
                bytes[i] = Next();
            return bytes;
        }

        private void Run()
        {
            try
            {
                while (!_stop)
                {
                    byte b = Next();
                    switch (b)
                    {
                        case 0xB0:
                        case 0xB3:
                            Write(b);
                            break;
                        case 0xF5:
                            byte[] check = Next(11);
                            _srd1 = check.Skip(4).SequenceEqual(Id) ? (byte)0x0C : (byte)0x04;
                            break;
                        case 0x70:
                            Write(0x80, _srd1);
                            break;
                        case 0x41:
                            byte[] address = Next(2);
                            byte[] page = Next(256);
                            for (int i = 0; i < page.Length; i++)
                                Flash[(address[0] << 8 | address[1] << 16) + i] = page[i];
                            break;
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        private void Write(params byte[] bytes)
        {
            _port.Write(bytes, 0, bytes.Length);
        }

        public void Dispose()
        {
            _stop = true;
            _thread.Join(2000);
            _port.Close();
        }
    }
}
