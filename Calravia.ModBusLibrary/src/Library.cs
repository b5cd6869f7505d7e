/*
 * Sends Modbus RTU requests to read holding registers, write registers and write file records, and
 * checks each answer. Each public operation encodes its arguments as big-endian words with Word.
 * Transact then adds the address, function code and CRC, and under one lock opens the port, clears
 * old input and writes the request. ReadAnswer collects the reply until its length is known, stops
 * when the Timeout budget runs out, and rejects a wrong address, function or CRC. A device
 * exception reply ends up as an IOException.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Ports;

namespace Calravia.ModBusLibrary
{
    /// <summary>
    /// A Modbus RTU master on a serial line (RS485): frames of address, function code, data and
    /// CRC-16, one request and its answer at a time. Answers are read on the caller's thread
    /// (SerialPort.DataReceived is not raised everywhere).
    /// </summary>
    public class Library : IDisposable
    {
        #region Enums

        /// <summary>
        /// How a test run on the device ended.
        /// </summary>
        public enum enErrorSendTest
        {
            Ok,
            Ko
        }

        #endregion

        #region Constants

        public const byte FC_READ_HOLDING_REGISTERS = 0x03;
        public const byte FC_WRITE_SINGLE_REGISTER = 0x06;
        public const byte FC_WRITE_MULTIPLE_REGISTERS = 0x10;
        public const byte FC_WRITE_FILE_RECORD = 0x15;

        /// <summary>
        /// The Modbus standard requires reference type 6 in every file record sub-request.
        /// </summary>
        private const byte FILE_RECORD_REFERENCE_TYPE = 0x06;

        #endregion

        #region Fields

        private readonly SerialPort _port;
        /// <summary>
        /// Holds one request and its answer together on the wire when several threads share an
        /// instance.
        /// </summary>
        private readonly object _lock = new object();

        #endregion

        #region Constructor

        /// <param name="portName">"COM&lt;n&gt;"</param>
        /// <param name="timeout">milliseconds a device may take to answer</param>
        public Library(string portName, int baudRate, int timeout)
        {
            // Framing is fixed at 8 data bits, no parity and one stop bit; only the port name and
            // baud rate can be chosen.
            _port = new SerialPort(portName, baudRate, Parity.None, 8, StopBits.One);
            Timeout = timeout;
        }

        #endregion

        #region Properties

        /// <summary>
        /// ReadAnswer reads this value again for each request, so a change takes effect on the next
        /// transaction.
        /// </summary>
        public int Timeout { get; set; }

        public bool IsOpen
        {
            get { return _port.IsOpen; }
        }

        #endregion

        #region Public methods

        public void Open()
        {
            if (!_port.IsOpen)
            {
                // Transact calls Open itself, so an explicit Open is only needed to catch port
                // errors early.
                _port.Open();
            }
        }

        public void Close()
        {
            if (_port.IsOpen)
            {
                _port.Close();
            }
        }

        public void Dispose()
        {
            Close();
            _port.Dispose();
        }

        public ushort[] ReadHoldingRegisters(byte address, ushort start, ushort count)
        {
            byte[] answer = Transact(address, FC_READ_HOLDING_REGISTERS, Word(start), Word(count));
            // answer[2] is the reply's byte count and the values start at index 3; reading count 2
            // gives byte count 4, so two values come from bytes 3 to 6.
            ushort[] values = new ushort[answer[2] / 2];
            for (int i = 0; i < values.Length; i++)
            {
                values[i] = (ushort)((answer[3 + 2 * i] << 8) | answer[4 + 2 * i]);
            }
            return values;
        }

        public void WriteSingleRegister(byte address, ushort register, ushort value)
        {
            Transact(address, FC_WRITE_SINGLE_REGISTER, Word(register), Word(value));
        }

        public void WriteMultipleRegisters(byte address, ushort start, ushort[] values)
        {
            byte[] data = new byte[5 + 2 * values.Length];
            Array.Copy(Word(start), 0, data, 0, 2);
            Array.Copy(Word((ushort)values.Length), 0, data, 2, 2);
            // For 3 values the data is 11 bytes: start (2), quantity (2), byte count 6, then the
            // six value bytes.
            data[4] = (byte)(2 * values.Length);
            for (int i = 0; i < values.Length; i++)
            {
                Array.Copy(Word(values[i]), 0, data, 5 + 2 * i, 2);
            }
            Transact(address, FC_WRITE_MULTIPLE_REGISTERS, data);
        }

        /// <summary>
        /// Writes data (an even number of bytes) as one record of a file: recordNumber is the first
        /// register of the record within the file.
        /// </summary>
        public void WriteFileRecord(byte address, ushort fileNumber, ushort recordNumber, byte[] data)
        {
            byte[] request = new byte[8 + data.Length];
            // The byte count covers the reference type, file, record and length fields (7 bytes)
            // plus the data; 4 data bytes give 11.
            request[0] = (byte)(7 + data.Length);
            request[1] = FILE_RECORD_REFERENCE_TYPE;
            Array.Copy(Word(fileNumber), 0, request, 2, 2);
            Array.Copy(Word(recordNumber), 0, request, 4, 2);
            // Record length is given in registers, so 4 data bytes give a length of 2.
            Array.Copy(Word((ushort)(data.Length / 2)), 0, request, 6, 2);
            Array.Copy(data, 0, request, 8, data.Length);
            Transact(address, FC_WRITE_FILE_RECORD, request);
        }

        /// <summary>
        /// The Modbus CRC-16 (polynomial 0xA001 reflected, start 0xFFFF); it goes on the line low byte first.
        /// </summary>
        public static ushort Crc16(byte[] data, int offset, int count)
        {
            ushort crc = 0xFFFF;
            for (int i = offset; i < offset + count; i++)
            {
                // Each byte is XORed into the low end, then shifted out bit by bit, applying
                // 0xA001 whenever a 1 bit drops off.
                crc ^= data[i];
                for (int bit = 0; bit < 8; bit++)
                {
                    crc = (crc & 1) != 0 ? (ushort)((crc >> 1) ^ 0xA001) : (ushort)(crc >> 1);
                }
            }
            return crc;
        }

        #endregion

        #region Private methods

        private static byte[] Word(ushort value)
        {
            // Big-endian: 0x1234 becomes {0x12, 0x34}.
            return new[] { (byte)(value >> 8), (byte)value };
        }

        private byte[] Transact(byte address, byte functionCode, params byte[][] parts)
        {
            MemoryStream frame = new MemoryStream();
            frame.WriteByte(address);
            frame.WriteByte(functionCode);
            foreach (byte[] part in parts)
            {
                frame.Write(part, 0, part.Length);
            }
            // GetBuffer can be longer than the bytes written, so the count comes from
            // frame.Length.
            ushort crc = Crc16(frame.GetBuffer(), 0, (int)frame.Length);
            // The CRC goes out low byte first, which ReadAnswer also expects.
            frame.WriteByte((byte)crc);
            frame.WriteByte((byte)(crc >> 8));
            byte[] request = frame.ToArray();

            lock (_lock)
            {
                Open();
                // Drops leftover bytes so the first byte read belongs to this reply.
                _port.DiscardInBuffer();
                _port.Write(request, 0, request.Length);
                byte[] answer = ReadAnswer(address, functionCode);
                // A set high bit in the function code marks an exception reply, and answer[2] then
                // holds the device's exception code.
                if ((answer[1] & 0x80) != 0)
                {
                    throw new IOException(string.Format("The Modbus device at address {0} refused function {1} (exception code {2})", address, functionCode, answer[2]));
                }
                return answer;
            }
        }

        private byte[] ReadAnswer(byte address, byte functionCode)
        {
            Stopwatch watch = Stopwatch.StartNew();
            byte[] answer = new byte[256];
            int length = 0;
            // Five bytes is the shortest reply and the full length of an exception reply: address,
            // function, code and CRC.
            int expected = 5;
            while (length < expected)
            {
                // The whole reply shares one budget; with Timeout 1000 and 400 ms spent, the next
                // read may wait 600 ms.
                int left = Timeout - (int)watch.ElapsedMilliseconds;
                if (left <= 0)
                {
                    throw new TimeoutException(string.Format("The Modbus device at address {0} does not answer", address));
                }
                _port.ReadTimeout = left;
                int b;
                try
                {
                    b = _port.ReadByte();
                }
                catch (TimeoutException)
                {
                    // A read timeout just loops back, and the budget check above turns it into
                    // this method's own TimeoutException.
                    continue;
                }
                answer[length++] = (byte)b;
                // Once the third byte arrives the length is known, unless this is an exception
                // reply, which keeps 5.
                if (length == 3 && (answer[1] & 0x80) == 0)
                {
                    switch (functionCode)
                    {
                        case FC_READ_HOLDING_REGISTERS:
                        case FC_WRITE_FILE_RECORD:
                            // These replies carry a byte count: 3 header bytes, the count, then 2
                            // CRC bytes.
                            expected = 5 + answer[2];
                            break;
                        default:
                            // Write replies echo 4 bytes of address and value or quantity: 2 + 4 +
                            // 2 = 8.
                            expected = 8;
                            break;
                    }
                }
            }

            ushort crc = Crc16(answer, 0, length - 2);
            // The function code is compared without bit 0x80, so an exception reply passes here
            // and Transact reports it.
            if (answer[0] != address || (answer[1] & 0x7F) != functionCode || answer[length - 2] != (byte)crc || answer[length - 1] != (byte)(crc >> 8))
            {
                throw new IOException(string.Format("A wrong answer came from the Modbus device at address {0}", address));
            }
            byte[] result = new byte[length];
            Array.Copy(answer, result, length);
            return result;
        }

        #endregion
    }
}
