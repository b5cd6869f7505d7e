// Stand-in for a PI device on the far end of a serial line (for tests; a pseudo-terminal made by
// socat). It answers what the PI provider and PIProviderLowLevel send it:
// - "$E0\r": the kick into the bootloader (no answer);
// - bootloader frames STX STX payload checksum ETX (STX 0x0F, ETX 0x04, DLE 0x05 escapes): version
//   (0) answers bootloader 250.4, erase (3), write flash (2) / EEPROM (5) store the bytes, read
//   flash (1) / EEPROM (4) give them back;
// - PI frames SOH ... EOT: acknowledged with ACK; the info request 0x65 is followed by an info
//   frame 0xA5 (ART 1, brand 1, firmware 1.0.0).
using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Threading;

namespace PIDevice
{
    public sealed class PIDeviceStandIn : IDisposable
    {
        private const byte STX = 0x0F, ETX = 0x04, DLE = 0x05, SOH = 0x01, EOT = 0x04, ACK = 0x06;

        private readonly SerialPort _port;
        private readonly Thread _thread;
        private volatile bool _stop;

        /// <summary>Flash and EEPROM contents by byte address, as written through the bootloader.</summary>
        public Dictionary<int, byte> Flash { get; } = new Dictionary<int, byte>();
        public Dictionary<int, byte> EEData { get; } = new Dictionary<int, byte>();
        public int ErasedBlocks { get; private set; }
        public bool BootKickSeen { get; private set; }

        /// <summary>Answers on the port at <paramref name="path"/> (the device's end of the line).</summary>
        public PIDeviceStandIn(string path)
        {
            _port = new SerialPort(path, 9600, Parity.None, 8, StopBits.One) { ReadTimeout = 200 };
            _port.Open();
            _thread = new Thread(Run) { IsBackground = true };
            _thread.Start();
        }

        private int Next()
        {
            return SerialDevice.DeviceLine.Next(_port, () => _stop);
        }

        private void Run()
        {
            try
            {
                while (!_stop)
                {
                    int b = Next();
                    if (b == '$')
                    {
                        if (Next() == 'E' && Next() == '0' && Next() == '\r')
                            BootKickSeen = true;
                    }
                    else if (b == STX)
                    {
                        Bootloader();
                    }
                    else if (b == SOH)
                    {
                        PIFrame();
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        private void Bootloader()
        {
            int b = Next();
            while (b == STX)
                b = Next();
            var payload = new List<byte>();
            while (b != ETX)
            {
                if (b == DLE)
                    b = Next();
                payload.Add((byte)b);
                b = Next();
            }
            byte sum = 0;
            payload.ForEach(x => sum += x);
            if (payload.Count < 2 || sum != 0)
                return;
            payload.RemoveAt(payload.Count - 1);
            byte[] p = payload.ToArray();
            switch (p[0])
            {
                case 0:
                    Reply(0, 2, 4, 250);
                    break;
                case 3:
                    ErasedBlocks += p[1];
                    Reply(3);
                    break;
                case 2:
                case 5:
                    Store(p[0] == 2 ? Flash : EEData, p);
                    Reply(p[0]);
                    break;
                case 1:
                case 4:
                    Reply(Load(p[0] == 1 ? Flash : EEData, p));
                    break;
            }
        }

        private static int Address(byte[] p)
        {
            return p[2] | (p[3] << 8) | (p[4] << 16);
        }

        private static void Store(Dictionary<int, byte> memory, byte[] p)
        {
            for (int i = 5; i < p.Length; i++)
                memory[Address(p) + i - 5] = p[i];
        }

        private static byte[] Load(Dictionary<int, byte> memory, byte[] p)
        {
            var answer = new List<byte>(p);
            for (int i = 0; i < 16; i++)
            {
                byte value;
                answer.Add(memory.TryGetValue(Address(p) + i, out value) ? value : (byte)0xFF);
            }
            return answer.ToArray();
        }

        private void Reply(params byte[] payload)
        {
            var frame = new List<byte> { STX, STX };
            byte sum = 0;
            foreach (byte x in payload)
            {
                sum += x;
                AddEscaped(frame, x);
            }
            AddEscaped(frame, (byte)-sum);
            frame.Add(ETX);
            _port.Write(frame.ToArray(), 0, frame.Count);
        }

        private static void AddEscaped(List<byte> frame, byte x)
        {
            if (x == STX || x == ETX || x == DLE)
                frame.Add(DLE);
            frame.Add(x);
        }

        private void PIFrame()
        {
            int cmd = Next();
            while (Next() != EOT)
            {
            }
            _port.Write(new[] { ACK }, 0, 1);
            if (cmd == 0x65)
            {
                // ART 1 (00 00 0A 01), version 1.0.0, brand 1, as GetINFODevice reads them.
                var args = new[]
                {
                    new byte[] { 0, 0, 0xA, 1 }, new byte[] { 0, 0, 0, 1 }, new byte[] { 0, 0, 0, 0 },
                    new byte[] { 0, 1, 0, 0 }, new byte[] { 0, 0, 0, 1 }, new byte[4], new byte[4],
                    new byte[4], new byte[] { 1, 0, 0, 0 }, new byte[4], new byte[4]
                };
                var frame = new List<byte> { SOH, 0xA5 };
                for (int i = 0; i < args.Length; i++)
                {
                    frame.Add(i == 0 ? (byte)0x02 : (byte)0x1F);
                    foreach (byte x in args[i])
                        frame.Add((byte)(x + 0x80));
                }
                frame.Add(0x12);
                int sum = 0;
                frame.ForEach(x => sum += x);
                for (int shift = 12; shift >= 0; shift -= 4)
                    frame.Add((byte)(((sum >> shift) & 0xF) + 0x80));
                frame.Add(EOT);
                _port.Write(frame.ToArray(), 0, frame.Count);
            }
        }

        public void Dispose()
        {
            _stop = true;
            _thread.Join(2000);
            _port.Close();
        }
    }
}
