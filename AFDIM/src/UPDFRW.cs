using System;
using System.Globalization;
using System.IO;
using System.Xml;
using Calravia.ModBusLibrary;

namespace AFDIM
{
    /// <summary>
    /// Firmware update of a Modbus device on RS485. Init reads the device description (its
    /// firmware node: fileName, address, fileNumber, endRegister); RunAction sends the firmware file
    /// (fileName under PathCommonApplicationData, else its name under PathMyDocument) as file
    /// records (function 21, 240 bytes each, 9960 registers to a file number), then writes its
    /// length (two registers) and CRC-16 at endRegister, where the device checks and takes it.
    /// Failures are thrown.
    /// </summary>
    public class UPDFRW
    {
        #region Enums

        public enum enBaudRate
        {
            B38400 = 38400
        }

        public enum enProtocolMode
        {
            RS485
        }

        public enum enBrand
        {
            CalraVia,
            Calberix,
            Veldenia
        }

        #endregion

        #region Constants

        private const int RecordBytes = 240;
        private const int RegistersPerFile = 9960;
        private const int Timeout = 2000;

        #endregion

        #region Fields

        private XmlElement _firmware;

        #endregion

        #region Properties

        /// <summary>Writes the steps to UPDFRW.log in PathCommonApplicationData.</summary>
        public bool Logging { get; set; }

        public string UICulture { get; set; }

        public enBaudRate BaudRate { get; set; }

        public enProtocolMode ProtocolMode { get; set; }

        public enBrand Brand { get; set; }

        public string PathCommonApplicationData { get; set; }

        public string PathMyDocument { get; set; }

        /// <summary>The number n of port "COM&lt;n&gt;".</summary>
        public int CommPort { get; set; }

        #endregion

        #region Public methods

        /// <param name="ret">"TRUE" when the device description tells how to update the firmware, else "FALSE"</param>
        public void Init(string deviceDescriptionFile, ref string ret)
        {
            _firmware = null;
            if (File.Exists(deviceDescriptionFile))
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(deviceDescriptionFile);
                _firmware = doc.SelectSingleNode("deviceDescription/firmware") as XmlElement;
            }
            ret = _firmware != null ? "TRUE" : "FALSE";
        }

        public void RunAction()
        {
            string fileName = _firmware.GetAttribute("fileName");
            string file = Path.Combine(PathCommonApplicationData, fileName);
            if (!File.Exists(file))
            {
                file = Path.Combine(PathMyDocument, Path.GetFileName(fileName));
            }
            byte[] image = File.ReadAllBytes(file);
            byte[] padded = new byte[image.Length + image.Length % 2];
            Array.Copy(image, padded, image.Length);

            byte address = byte.Parse(_firmware.GetAttribute("address"), CultureInfo.InvariantCulture);
            int fileNumber = int.Parse(_firmware.GetAttribute("fileNumber"), CultureInfo.InvariantCulture);
            ushort endRegister = ushort.Parse(_firmware.GetAttribute("endRegister"), CultureInfo.InvariantCulture);
            Log(string.Format("Sending {0} ({1} bytes) to the device at address {2} on COM{3}, {4} baud", file, image.Length, address, CommPort, (int)BaudRate));

            using (Library modbus = new Library("COM" + CommPort, (int)BaudRate, Timeout))
            {
                for (int offset = 0; offset < padded.Length; offset += RecordBytes)
                {
                    byte[] record = new byte[Math.Min(RecordBytes, padded.Length - offset)];
                    Array.Copy(padded, offset, record, 0, record.Length);
                    int register = offset / 2;
                    modbus.WriteFileRecord(address, (ushort)(fileNumber + register / RegistersPerFile), (ushort)(register % RegistersPerFile), record);
                }
                ushort crc = Library.Crc16(image, 0, image.Length);
                modbus.WriteMultipleRegisters(address, endRegister, new[] { (ushort)(image.Length >> 16), (ushort)image.Length, crc });
            }
            Log("Firmware sent and taken by the device");
        }

        #endregion

        #region Private methods

        private void Log(string message)
        {
            if (Logging)
            {
                File.AppendAllText(Path.Combine(PathCommonApplicationData, "UPDFRW.log"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + " " + message + Environment.NewLine);
            }
        }

        #endregion
    }
}
