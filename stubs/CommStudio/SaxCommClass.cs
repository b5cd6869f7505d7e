// Stand-in for Sax.net CommStudio (a serial port component): SaxCommClass with the members that
// AccessProvider and the AccessProject driver stand-in call, over System.IO.Ports.
using System.IO.Ports;

namespace CommStudio
{
    public class SaxCommClass
    {
        private readonly SerialPort _port = new SerialPort { ReadTimeout = 2000 };

        /// <summary>"COM&lt;n&gt;" (under Mono a file of that name in the working folder).</summary>
        public string PortName
        {
            get { return _port.PortName; }
            set { _port.PortName = value; }
        }

        public int BaudRate
        {
            get { return _port.BaudRate; }
            set { _port.BaudRate = value; }
        }

        public bool RTSEnable
        {
            get { return _port.RtsEnable; }
            set { _port.RtsEnable = value; }
        }

        public bool PortOpen
        {
            get { return _port.IsOpen; }
            set
            {
                if (value && !_port.IsOpen)
                    _port.Open();
                else if (!value && _port.IsOpen)
                    _port.Close();
            }
        }

        public void Write(byte[] data)
        {
            _port.Write(data, 0, data.Length);
        }

        /// <summary>Reads one byte; -1 when none comes within the timeout.</summary>
        public int ReadByte()
        {
            try
            {
                return _port.ReadByte();
            }
            catch (System.TimeoutException)
            {
                return -1;
            }
        }
    }
}
