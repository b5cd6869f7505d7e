using System;
using System.Runtime.InteropServices;
using System.Web;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// It uses for another firmware
    ///     INFO messages:
    ///     ┌──┬──┬──┬───────────┬──┬───────────┬────────────┐
    ///  *1 │IN│V │R │B          │NR│  BASEADDR │ROW DATA    │
    ///     │DE│ER│EL│U          │  │           │            │
    ///     │X │SI│EA│I          │  │           │            │
    ///     │  │ON│SE│L          │  │           │            │
    ///     │  │  │  │D          │  │           │            │
    ///     └──┴──┴──┴───────────┴──┴───────────┴────────────┘  
    ///     ┌──┐
    ///  *2 │IN│ INFO COMANDO IN CASO DI SOLA CANCELLAZIONE
    ///     │DE│
    ///     │X │
    ///     └──┘
    /// </summary>
    [Guid("D08C03B8-9004-4D9E-BE2F-C451474FC312")]
    public class OtherFirmware : Message, IMessage, IParse
    {
        #region Properties

        private byte _index;

        /// <summary>
        /// Firmware index [*1*2]
        /// </summary>
        [DispId(40)]
        public byte Index
        {
            get { return _index; }
            internal set { _index = value; }
        }

        private byte _version;

        /// <summary>
        /// Version of the firmware [*1]
        /// </summary>
        [DispId(41)]
        public byte Version
        {
            get { return _version; }
            internal set { _version = value; }
        }

        private byte _release;

        /// <summary>
        /// Release of the firmware [*1]
        /// </summary>
        [DispId(42)]
        public byte Release
        {
            get { return _release; }
            internal set { _release = value; }
        }

        private byte _build;

        /// <summary>
        /// Build of the firmware [*1]
        /// </summary>
        [DispId(43)]
        public byte Build
        {
            get { return _build; }
            internal set { _build = value; }
        }

        private uint _baseAddr;

        /// <summary>
        /// Address of the firmware [*1 LSbyte first]
        /// </summary>
        [DispId(44)]
        public uint BaseAddr
        {
            get { return _baseAddr; }
            internal set { _baseAddr = value; }
        }

        private byte[] _rowData;

        /// <summary>
        /// Row data of the firmware [*1]
        /// </summary>
        [DispId(45)]
        public byte[] RowData
        {
            get { return _rowData; }
            internal set { _rowData = value; }
        }

        /// <summary>
        /// INFORMAZIONI AGGIUNTIVE: STATO
        /// </summary>
        [DispId(46)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;

                if ((value != null) && (value.Length >= 4))
                {
                    Index = FieldINFO[0];
                    Version = FieldINFO[1];
                    Release = FieldINFO[2];
                    Build = FieldINFO[3];

                    if (value.Length > 4)
                    {
                        byte[] serialization = { 0, 0, 0, 0 };
                        serialization[3] = FieldINFO[4];
                        serialization[2] = FieldINFO[5];
                        serialization[1] = FieldINFO[6];
                        serialization[0] = FieldINFO[7];
                        BaseAddr = BitConverter.ToUInt32(serialization, 0);

                        var rowData = new byte[FieldINFO.Length - 8];
                        for (var i = 8; i < FieldINFO.Length; i++)
                        {
                            rowData[i - 8] = FieldINFO[i];
                        }
                        RowData = rowData;
                    }
                }
                else if ((value != null) && (value.Length == 1))
                {
                    Index = FieldINFO[0];
                }
            }
        }

        #endregion

        #region IParse - IMessage - ToString - Clone

        /// <summary>
        /// Retrieve a string that represents the current message
        /// </summary>
        [DispId(47)]
        public new string ToString()
        {
            return "OtherFirmware";
        }

        /// <summary>
        /// Creates a new message that is a copy of the current message
        /// </summary>
        [DispId(48)]
        public new IMessage Clone()
        {
            var message = new OtherFirmware();
            byte[] packetData = null;
            if (FieldPD != null)
            {
                packetData = new byte[FieldPD.Length];
                for (var i = 0; i < FieldPD.Length; i++)
                {
                    packetData[i] = FieldPD[i];
                }
            }
            message.FieldPD = packetData;

            byte[] fieldINFO = null;
            if (FieldINFO != null)
            {
                fieldINFO = new byte[FieldINFO.Length];
                for (var i = 0; i < FieldINFO.Length; i++)
                {
                    fieldINFO[i] = FieldINFO[i];
                }
            }
            message.FieldINFO = fieldINFO;
            return message;
        }

        #endregion
    }
}
