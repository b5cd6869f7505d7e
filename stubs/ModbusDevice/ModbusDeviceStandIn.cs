// Stands in for a Modbus RTU device on RS485 (the device that modbus/DeviceDescription.xml
// describes), which is not to be had here, at the other end of a serial line (a pseudo-terminal
// made by socat). It answers the frames sent to its address (CRC-16 checked; a wrong one gets no
// answer, as on the line) and holds 65536 holding registers:
// - 0x03 reads registers, 0x06 and 0x10 write them;
// - a write of a test number to TestCommandRegister starts that test: TestResultRegister is 1
//   (running), then after TestDuration 2 (passed) or 3 (failed, for the numbers in FailingTests);
// - 0x15 (write file record, reference type 6) takes the firmware file: record numbers are the
//   register offsets within file numbers 1, 2, ... of 9960 registers each; a write of three
//   registers (length high, length low, CRC-16) at FirmwareEndRegister joins them into Firmware,
//   or is refused (exception 4) when the CRC does not match;
// - any other function is refused (exception 1).
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;
using System.Threading;

namespace ModbusDevice
{
    public sealed class ModbusDeviceStandIn : IDisposable
    {
        private const int RegistersPerFile = 9960;

        private readonly SerialPort _port;
        private readonly Thread _thread;
        private readonly SortedDictionary<int, byte[]> _records = new SortedDictionary<int, byte[]>();
        private volatile bool _stop;

        public byte Address { get; set; }

        public ushort[] Registers { get; } = new ushort[65536];

        public ushort TestCommandRegister { get; set; } = 200;
        public ushort TestResultRegister { get; set; } = 201;
        public int TestDuration { get; set; } = 300;
        public HashSet<int> FailingTests { get; } = new HashSet<int>();

        public ushort FirmwareEndRegister { get; set; } = 900;

        /// <summary>The firmware file last taken, or null.</summary>
        public byte[] Firmware { get; private set; }

        /// <summary>Answers as device <paramref name="address"/> on the port at <paramref name="path"/> (the device's end of the line).</summary>
        public ModbusDeviceStandIn(string path, byte address, int baudRate = 38400)
        {
            Address = address;
            _port = new SerialPort(path, baudRate, Parity.None, 8, StopBits.One) { ReadTimeout = 200 };
            _port.Open();
            _thread = new Thread(Run) { IsBackground = true };
            _thread.Start();
        }

        public void Dispose()
        {
            _stop = true;
            _thread.Join();
            _port.Close();
        }

        private byte Next()
        {
            return SerialDevice.DeviceLine.Next(_port, () => _stop);
        }

        private void Read(List<byte> frame, int count)
        {
            for (int i = 0; i < count; i++)
            {
                frame.Add(Next());
            }
        }

        private void Run()
        {
            try
            {
                while (!_stop)
                {
                    var frame = new List<byte> { Next(), Next() };
                    switch (frame[1])
                    {
                        case 0x03:
                        case 0x06:
                            Read(frame, 6);
                            break;
                        case 0x10:
                            Read(frame, 5);
                            Read(frame, frame[6] + 2);
                            break;
                        case 0x15:
                            Read(frame, 1);
                            Read(frame, frame[2] + 2);
                            break;
                        default:
                            Thread.Sleep(50);
                            _port.DiscardInBuffer();
                            break;
                    }
                    byte[] bytes = frame.ToArray();
                    if (frame[0] != Address || bytes.Length < 4)
                        continue;
                    ushort crc = Crc16(bytes, bytes.Length - 2);
                    if (bytes[bytes.Length - 2] != (byte)crc || bytes[bytes.Length - 1] != (byte)(crc >> 8))
                        continue;
                    Send(Answer(bytes));
                }
            }
            catch (Exception)
            {
            }
        }

        private static ushort Word(byte[] bytes, int index)
        {
            return (ushort)((bytes[index] << 8) | bytes[index + 1]);
        }

        private byte[] Answer(byte[] request)
        {
            byte fc = request[1];
            switch (fc)
            {
                case 0x03:
                {
                    ushort start = Word(request, 2), count = Word(request, 4);
                    var answer = new List<byte> { Address, fc, (byte)(2 * count) };
                    lock (Registers)
                    {
                        for (int i = 0; i < count; i++)
                        {
                            answer.Add((byte)(Registers[start + i] >> 8));
                            answer.Add((byte)Registers[start + i]);
                        }
                    }
                    return answer.ToArray();
                }
                case 0x06:
                    Write(Word(request, 2), new[] { Word(request, 4) });
                    return Copy(request, 6);
                case 0x10:
                {
                    ushort start = Word(request, 2), count = Word(request, 4);
                    var values = new ushort[count];
                    for (int i = 0; i < count; i++)
                        values[i] = Word(request, 7 + 2 * i);
                    if (start == FirmwareEndRegister && count == 3 && !TakeFirmware(values))
                        return new byte[] { Address, (byte)(fc | 0x80), 0x04 };
                    Write(start, values);
                    return Copy(request, 6);
                }
                case 0x15:
                {
                    int file = Word(request, 4), record = Word(request, 6), length = Word(request, 8);
                    byte[] data = new byte[2 * length];
                    Array.Copy(request, 10, data, 0, data.Length);
                    lock (_records)
                        _records[(file - 1) * RegistersPerFile + record] = data;
                    return Copy(request, request.Length - 2);
                }
                default:
                    return new byte[] { Address, (byte)(fc | 0x80), 0x01 };
            }
        }

        private static byte[] Copy(byte[] request, int count)
        {
            byte[] answer = new byte[count];
            Array.Copy(request, answer, count);
            return answer;
        }

        private void Write(ushort start, ushort[] values)
        {
            lock (Registers)
            {
                Array.Copy(values, 0, Registers, start, values.Length);
                if (start <= TestCommandRegister && TestCommandRegister < start + values.Length)
                    StartTest(Registers[TestCommandRegister]);
            }
        }

        private void StartTest(int test)
        {
            Registers[TestResultRegister] = 1;
            new Thread(() =>
            {
                Thread.Sleep(TestDuration);
                lock (Registers)
                    Registers[TestResultRegister] = (ushort)(FailingTests.Contains(test) ? 3 : 2);
            }) { IsBackground = true }.Start();
        }

        private bool TakeFirmware(ushort[] values)
        {
            int length = (values[0] << 16) | values[1];
            var image = new MemoryStream();
            lock (_records)
            {
                foreach (KeyValuePair<int, byte[]> record in _records)
                {
                    image.Position = 2L * record.Key;
                    image.Write(record.Value, 0, record.Value.Length);
                }
                _records.Clear();
            }
            if (image.Length < length)
                return false;
            byte[] firmware = new byte[length];
            Array.Copy(image.GetBuffer(), firmware, length);
            if (Crc16(firmware, length) != values[2])
                return false;
            Firmware = firmware;
            return true;
        }

        private void Send(byte[] answer)
        {
            ushort crc = Crc16(answer, answer.Length);
            _port.Write(answer, 0, answer.Length);
            _port.Write(new[] { (byte)crc, (byte)(crc >> 8) }, 0, 2);
        }

        private static ushort Crc16(byte[] data, int count)
        {
            ushort crc = 0xFFFF;
            for (int i = 0; i < count; i++)
            {
                crc ^= data[i];
                for (int bit = 0; bit < 8; bit++)
                    crc = (crc & 1) != 0 ? (ushort)((crc >> 1) ^ 0xA001) : (ushort)(crc >> 1);
            }
            return crc;
        }
    }
}
