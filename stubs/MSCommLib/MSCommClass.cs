// Stand-in for MSCommLib (the interop of Microsoft's MSComm serial control, MSCOMM32.OCX): the
// members the providers call, over System.IO.Ports. CommPort n opens the port named "COM<n>", as
// the providers name their ports (under Mono a file of that name in the working folder).
using System;
using System.IO.Ports;

namespace MSCommLib
{
    public enum InputModeConstants
    {
        comInputModeText = 0,
        comInputModeBinary = 1
    }

    public class MSCommClass
    {
        private readonly SerialPort _port = new SerialPort();

        public short CommPort { get; set; }

        public InputModeConstants InputMode { get; set; }

        public bool DTREnable
        {
            get { return _port.DtrEnable; }
            set { _port.DtrEnable = value; }
        }

        public bool RTSEnable
        {
            get { return _port.RtsEnable; }
            set { _port.RtsEnable = value; }
        }

        /// <summary>"baud,parity,data bits,stop bits", e.g. "9600,N,8,1".</summary>
        public string Settings
        {
            get
            {
                return string.Format("{0},{1},{2},{3}", _port.BaudRate, _port.Parity.ToString()[0], _port.DataBits, _port.StopBits == StopBits.Two ? 2 : 1);
            }
            set
            {
                string[] parts = value.Split(',');
                _port.BaudRate = int.Parse(parts[0]);
                switch (parts[1].Trim().ToUpperInvariant())
                {
                    case "E": _port.Parity = Parity.Even; break;
                    case "O": _port.Parity = Parity.Odd; break;
                    default: _port.Parity = Parity.None; break;
                }
                _port.DataBits = int.Parse(parts[2]);
                _port.StopBits = parts[3].Trim() == "2" ? StopBits.Two : StopBits.One;
            }
        }

        public bool PortOpen
        {
            get { return _port.IsOpen; }
            set
            {
                if (value && !_port.IsOpen)
                {
                    _port.PortName = "COM" + CommPort;
                    _port.Open();
                }
                else if (!value && _port.IsOpen)
                {
                    _port.Close();
                }
            }
        }

        /// <summary>Writes a byte array (binary mode) or a string.</summary>
        public object Output
        {
            set
            {
                byte[] bytes = value as byte[];
                if (bytes != null)
                    _port.Write(bytes, 0, bytes.Length);
                else
                    _port.Write(Convert.ToString(value));
            }
        }

        /// <summary>The bytes waiting (binary mode) or the text waiting.</summary>
        public object Input
        {
            get
            {
                if (InputMode == InputModeConstants.comInputModeText)
                    return _port.ReadExisting();
                byte[] bytes = new byte[_port.BytesToRead];
                int n = _port.Read(bytes, 0, bytes.Length);
                Array.Resize(ref bytes, n);
                return bytes;
            }
        }

        public short InBufferCount
        {
            get { return (short)_port.BytesToRead; }
        }
    }
}
