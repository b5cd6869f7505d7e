using System;
using System.IO;
using System.IO.Ports;
using System.Threading;
using System.Xml;

namespace Nit.Pelsario.Comm.Serial
{
    /// <summary>
    /// Link layer of the device over a serial port. A frame (FT FC PD INFO FCS) goes on the line as
    /// SOM, its bytes with SOM, EOM and ESC escaped (ESC, byte ^ 0x20), EOM. On receipt the fields are
    /// split again: FC has 2 bytes when it starts with 0xF0; PD has 1 byte, 3 when PD[0] is 5 (data page,
    /// 16-bit length follows), 5 when PD[0] is 7 (32-bit length), 2 more when PD[0] has the block flag
    /// 0x10 (blocks left); FCS is the last 2 bytes, INFO what lies between.
    /// Bytes are read on an own thread: SerialPort.DataReceived is not raised by Mono on Linux.
    /// </summary>
    public class SerialIO
    {
        private const byte SOM = 0x02;
        private const byte EOM = 0x03;
        private const byte ESC = 0x10;

        public struct MessageDataStruct
        {
            public byte fieldFT;
            public byte[] fieldFC;
            public byte[] fieldPD;
            public byte[] fieldINFO;
            public byte[] fieldFCS;
        }

        /// <summary>Values as Core.Error.</summary>
        public enum ComunicationError : int
        {
            Frame = 1,
            RXTimeout = 10,
            TXTimeout = 11
        }

        public delegate void OnInternalDataReceivedEventHandler(MessageDataStruct messageReceived);
        public delegate void OnInternalErrorEventHandler(ComunicationError error);

        public event OnInternalDataReceivedEventHandler OnInternalDataReceived;
        public event OnInternalErrorEventHandler OnInternalError;

        private SerialPort _port;
        private Thread _reader;
        private Timer _answerTimer;
        private int _timeout = 3000;

        /// <summary>
        /// Opens the port. <paramref name="configXML"/> may set <c>baudRate</c> and <c>timeout</c> (ms, answer and write)
        /// as attributes of its root element, e.g. <c>&lt;serial baudRate="115200" timeout="3000"/&gt;</c>.
        /// </summary>
        public bool OpenConnection(string deviceName, string configXML)
        {
            int baudRate = 115200;
            if (!string.IsNullOrEmpty(configXML))
            {
                XmlDocument config = new XmlDocument();
                config.LoadXml(configXML);
                if (config.DocumentElement.HasAttribute("baudRate"))
                    baudRate = int.Parse(config.DocumentElement.GetAttribute("baudRate"));
                if (config.DocumentElement.HasAttribute("timeout"))
                    _timeout = int.Parse(config.DocumentElement.GetAttribute("timeout"));
            }
            SerialPort port = new SerialPort(deviceName, baudRate, Parity.None, 8, StopBits.One) { ReadTimeout = 100, WriteTimeout = _timeout };
            try
            {
                port.Open();
            }
            catch (IOException)
            {
                return false;
            }
            _port = port;
            _answerTimer = new Timer(state => RaiseError(ComunicationError.RXTimeout));
            _reader = new Thread(() => ReadFrames(port)) { IsBackground = true, Name = "SerialIO " + deviceName };
            _reader.Start();
            return true;
        }

        public bool CloseConnection()
        {
            SerialPort port = _port;
            if (port == null)
                return false;
            _port = null;
            if (Thread.CurrentThread != _reader)
                _reader.Join();
            _answerTimer.Dispose();
            port.Close();
            return true;
        }

        /// <summary>
        /// Sends a frame. With <paramref name="waitAnswer"/> or <paramref name="armTimeout"/> an answer is due
        /// within the timeout, else RXTimeout is raised. The last two flags are not used by this link.
        /// </summary>
        public bool Write(MessageDataStruct data, bool waitAnswer, bool armTimeout, bool flag1, bool flag2)
        {
            MemoryStream frame = new MemoryStream();
            frame.WriteByte(SOM);
            WriteEscaped(frame, new byte[] { data.fieldFT });
            WriteEscaped(frame, data.fieldFC);
            WriteEscaped(frame, data.fieldPD);
            WriteEscaped(frame, data.fieldINFO);
            WriteEscaped(frame, data.fieldFCS);
            frame.WriteByte(EOM);
            if (waitAnswer || armTimeout)
                _answerTimer.Change(_timeout, Timeout.Infinite);
            try
            {
                _port.Write(frame.GetBuffer(), 0, (int)frame.Length);
            }
            catch (TimeoutException)
            {
                RaiseError(ComunicationError.TXTimeout);
                return false;
            }
            return true;
        }

        private static void WriteEscaped(Stream frame, byte[] bytes)
        {
            if (bytes == null)
                return;
            foreach (byte b in bytes)
            {
                if (b == SOM || b == EOM || b == ESC)
                {
                    frame.WriteByte(ESC);
                    frame.WriteByte((byte)(b ^ 0x20));
                }
                else
                    frame.WriteByte(b);
            }
        }

        private void ReadFrames(SerialPort port)
        {
            byte[] buffer = new byte[512];
            MemoryStream frame = null;
            bool escaped = false;
            while (_port == port)
            {
                int count;
                try
                {
                    count = port.Read(buffer, 0, buffer.Length);
                }
                catch (TimeoutException)
                {
                    continue;
                }
                for (int i = 0; i < count; i++)
                {
                    byte b = buffer[i];
                    if (b == SOM)
                        frame = new MemoryStream();
                    else if (frame == null)
                        continue;
                    else if (b == EOM)
                    {
                        Deliver(frame.ToArray());
                        frame = null;
                    }
                    else if (b == ESC)
                        escaped = true;
                    else
                    {
                        frame.WriteByte(escaped ? (byte)(b ^ 0x20) : b);
                        escaped = false;
                    }
                }
            }
        }

        private void Deliver(byte[] frame)
        {
            int fcLength = frame.Length > 1 && frame[1] == 0xF0 ? 2 : 1;
            int pdLength = 0;
            if (frame.Length > 1 + fcLength)
            {
                byte type = (byte)(frame[1 + fcLength] & 0x0F);
                pdLength = (type == 7 ? 5 : type == 5 ? 3 : 1) + ((frame[1 + fcLength] & 0x10) != 0 ? 2 : 0);
            }
            int infoLength = frame.Length - 1 - fcLength - pdLength - 2;
            if (pdLength == 0 || infoLength < 0)
            {
                RaiseError(ComunicationError.Frame);
                return;
            }
            MessageDataStruct message = new MessageDataStruct();
            message.fieldFT = frame[0];
            message.fieldFC = Slice(frame, 1, fcLength);
            message.fieldPD = Slice(frame, 1 + fcLength, pdLength);
            message.fieldINFO = infoLength > 0 ? Slice(frame, 1 + fcLength + pdLength, infoLength) : null;
            message.fieldFCS = Slice(frame, frame.Length - 2, 2);
            _answerTimer.Change(Timeout.Infinite, Timeout.Infinite);
            if (OnInternalDataReceived != null)
                OnInternalDataReceived(message);
        }

        private static byte[] Slice(byte[] bytes, int offset, int length)
        {
            byte[] slice = new byte[length];
            Array.Copy(bytes, offset, slice, 0, length);
            return slice;
        }

        private void RaiseError(ComunicationError error)
        {
            if (OnInternalError != null)
                OnInternalError(error);
        }
    }
}
