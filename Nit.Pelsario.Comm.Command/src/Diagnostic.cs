using System;
using System.Web;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// General description:
    ///     INFO field:
    ///     ┌────────┬────────┐
    ///     │  Byte 0│Byte 1..│
    ///     ├────────┼────────┤
    ///     │Diagnost│Reserved│
    ///     │   ics  │        │
    ///     │ state  │        │
    ///     └────────┴────────┘
    /// </summary>
    [Guid("9283DF8F-FA61-4b37-943C-3D713F18CA40")]
    public class Diagnostic : Message, IMessage, IParse
    {
        private byte[] _diagnosticState;

        /// <summary>
        /// Initialization of the diagnostic
        /// </summary>
        public Diagnostic()
            : base()
        { }

        #region Properties

        /// <summary>
        /// INFORMAZIONI AGGIUNTIVE: diagnosticState
        /// </summary>
        [DispId(40)]
        public byte[] DiagnosticState
        {
            get { return _diagnosticState; }
            internal set { _diagnosticState = value; }
        }

        /// <summary>
        /// INFORMAZIONI AGGIUNTIVE: diagnosticState + riservato
        /// </summary>
        [DispId(41)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                if ((value != null) && (value.Length > 0))
                {
                    DiagnosticState = value;
                }
            }
        }

        #endregion

        #region IParse - IMessage - ToString - Clone

        /// <summary>
        /// Retrieve a string that represents the current message
        /// </summary>
        [DispId(42)]
        public new string ToString()
        {
            return "Diagnostic";
        }

        /// <summary>
        /// Creates a new message that is a copy of the current message
        /// </summary>
        [DispId(43)]
        public new IMessage Clone()
        {
            var message = new Diagnostic();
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

    /// <summary>
    /// Ask diagnostic command
    /// Command CODE: 0x7E
    /// Command CID: 0x86
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("9C9CFC0B-8B62-45cf-93EA-C3DBD67AF9B7")]
    public class AskDiagnostic : Diagnostic, IMessage, IParse
    {
        /// <summary>
        /// Init the message
        /// </summary>
        public AskDiagnostic()
            : base()
        {
            FieldFT = 0x7E;
            FieldFC = new byte[] { 0x86 };
            FieldPD = new byte[] { 0x00 };
        }

        /// <summary>
        /// Retrieve a string that represents the current message
        /// </summary>
        [DispId(50)]
        public new string ToString()
        {
            return "AskDiagnostic";
        }

        /// <summary>
        /// Creates a new message that is a copy of the current message
        /// </summary>
        [DispId(51)]
        public new IMessage Clone()
        {
            var message = new AskDiagnostic();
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
    }

    /// <summary>
    /// Response to check the diagnostic of the module
    /// Response CODE: 0x7F
    /// Response CID: 0x86
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("C8E67AF9-48E2-4e0c-AC77-85E72C792AB1")]
    public class ResponseDiagnostic : Diagnostic, IMessage, IParse
    {
        #region FACTORY

        /// <summary>
        /// Initialization of the message
        /// </summary>
        public ResponseDiagnostic()
        {
            FieldFT = 0x7F;
            FieldFC = new byte[] { 0x86 };
            FieldPD = new byte[] { 0x03 };
            var serialization = new byte[3];
            FieldINFO = serialization;
        }

        /// <summary>
        /// Initialization of the message
        /// </summary>
        public ResponseDiagnostic(byte[] diagnosticState)
            : this()
        {
            Init(ref diagnosticState);
        }

        /// <summary>
        /// Initialization of the message
        /// </summary>
        [DispId(50)]
        public void Init(ref byte[] diagnosticState)
        {
            if ((diagnosticState != null) && (diagnosticState.Length >= 3))
            {
                byte[] serialized = { diagnosticState[0], diagnosticState[1], diagnosticState[2] };
                FieldINFO = serialized;
            }
            DiagnosticState = diagnosticState;
        }

        #endregion

        #region IParse - IMessage - ToString - Clone

        /// <summary>
        /// Retrieve a string that represents the current message
        /// </summary>
        [DispId(51)]
        public new string ToString()
        {
            return "ResponseDiagnostic";
        }

        /// <summary>
        /// Creates a new message that is a copy of the current message
        /// </summary>
        [DispId(52)]
        public new IMessage Clone()
        {
            var message = new ResponseDiagnostic();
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

    /// <summary>
    /// Response to check the diagnostic of the internal modules
    /// Response CODE: 0x7F
    /// Response CID: 0x86
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("8F7666A0-89FC-4936-B710-ABAC73FDB567")]
    public class ResponseDiagnosticEx : Diagnostic, IMessage, IParse
    {
        private byte _device;

        /// <summary>
        /// Device ID:
        /// 00h Controller
        /// 02h Communication
        /// 03h Line Horizontal
        /// 04h Line Vertical
        /// 05h Column
        /// 06h Cartridge
        /// 07h Matrix Power Supply
        /// 08h Color Icon
        /// </summary>
        [DispId(50)]
        public byte Device
        {
            get { return _device; }
            internal set { _device = value; }
        }

        #region FACTORY

        /// <summary>
        /// Initialization of the message
        /// </summary>
        public ResponseDiagnosticEx()
        {
            FieldFT = 0x7F;
            FieldFC = new byte[] { 0x86 };
            FieldPD = new byte[] { 0x04 };
            var serialization = new byte[4];
            base.FieldINFO = serialization;
        }

        /// <summary>
        /// Info additiona
        /// </summary>
        [DispId(51)]
        public new byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                if ((value != null) && (value.Length >= 3))
                {
                    Device = FieldINFO[0];
                    var newValue = new byte[FieldINFO.Length - 1];
                    for (var i = 0; i < FieldINFO.Length - 1; i++)
                    {
                        newValue[i] = FieldINFO[i + 1];
                    }
                    DiagnosticState = newValue;
                }
            }
        }

        /// <summary>
        /// Initialization of the message
        /// </summary>
        public ResponseDiagnosticEx(byte device, byte[] diagnosticState)
            : this()
        {
            Init(device, ref diagnosticState);
        }

        /// <summary>
        /// Initialization of the message
        /// </summary>
        [DispId(52)]
        public void Init(byte device, ref byte[] diagnosticState)
        {
            var serialization = new byte[4];
            serialization[0] = device;
            if ((diagnosticState != null) && (diagnosticState.Length >= 3))
            {
                serialization[1] = diagnosticState[0];
                serialization[2] = diagnosticState[1];
                serialization[3] = diagnosticState[2];
                base.FieldINFO = serialization;
                Device = device;
                DiagnosticState = diagnosticState;
            }
        }

        #endregion

        #region IParse - IMessage - ToString - Clone

        /// <summary>
        /// Retrieve a string that represents the current message
        /// </summary>
        [DispId(53)]
        public new string ToString()
        {
            return "ResponseDiagnosticEx";
        }

        /// <summary>
        /// Creates a new message that is a copy of the current message
        /// </summary>
        [DispId(54)]
        public new IMessage Clone()
        {
            var message = new ResponseDiagnosticEx();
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
