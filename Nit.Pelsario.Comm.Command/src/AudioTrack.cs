/*
 * Builds and parses byte-level messages for audio-track and configuration-mode commands. Each
 * class fixes FieldFT, FieldFC and FieldPD in its constructor and carries its payload in
 * FieldINFO. The audio payload is a big-endian two-byte index, an optional language byte, a flags
 * byte, a frequency byte and then raw samples. Init encodes that layout and writes the payload
 * length into FieldPD, while each hiding FieldINFO setter decodes incoming bytes back into the
 * typed properties. Clone builds a fresh default instance and deep-copies FieldPD and then
 * FieldINFO, so the copy's properties come from re-parsing.
 */
using System;
using System.Runtime.InteropServices;
using System.Xml.Serialization;

#region ExecuteAudioTrack

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Audio-track message with a two-byte length field: FieldPD is the byte 5 followed by the
    /// big-endian length of FieldINFO.
    /// </summary>
    [Guid("CADC6996-F9CB-4121-A3D3-B56ADE81B35B")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteAudioTrack : AudioTrack, IMessage, IParse
    {
        /// <summary>
        /// The default instance has zero length bytes and no payload. Clone starts from it, and in
        /// this class assigning FieldINFO later does not update those length bytes.
        /// </summary>
        public ExecuteAudioTrack()
        {
            this.FieldFT = 0x7D;
            byte[] FC = { 0x74 };
            this.FieldFC = FC;
            byte[] DATA = { 0x5, 0x0, 0x0 };

            this.FieldPD = DATA;
        }

        /// <summary>
        /// The unsigned index is reinterpreted as Int16 bit for bit, so 65535 becomes -1. There is
        /// no chaining to the default constructor because Init sets every header field itself.
        /// </summary>
        public ExecuteAudioTrack(UInt16 index, byte audioFlagsAndSampleBits,
            byte sampleFrequency, byte[] samples)
        {
            this.Init((Int16)index, audioFlagsAndSampleBits,
                sampleFrequency, ref samples);
        }

        /// <summary>
        /// Rebuilds header and payload from the arguments, replacing any earlier state. samples is
        /// passed by ref but never reassigned, so the caller's variable is left as it was.
        /// </summary>
        [DispId(50)]
        public void Init(Int16 index, byte audioFlagsAndSampleBits,
            byte sampleFrequency, ref byte[] samples)
        {
            // Stays 0 for null samples, which yields a four-byte payload with no sample bytes.
            long sampleLen = 0;

            if (samples != null)
                sampleLen = samples.Length;

            long len = sampleLen + 4;

            this.FieldFT = 0x7D;
            byte[] FC = { 0x74 };
            this.FieldFC = FC;
            // Example: 100 samples give len 104, so FieldPD becomes {5, 0x00, 0x68}. Two length
            // bytes hold at most 65535, so samples must stay within 65531 bytes.
            byte[] DATA = { 0x5, (byte)(len >> 8),
                (byte)(len & 0xFF)};

            this.FieldPD = DATA;

            byte[] NEWINFO = new byte[4 + sampleLen];
            // Index goes high byte first. For Int16 -1 the shift keeps the sign and the byte cast
            // keeps only the low eight bits, giving 0xFF 0xFF.
            NEWINFO[0] = (byte)(index >> 8);
            NEWINFO[1] = (byte)(index & 0xFF);
            NEWINFO[2] = audioFlagsAndSampleBits;
            NEWINFO[3] = sampleFrequency;

            // Copies the samples element by element, so later changes to the caller's array do not
            // reach FieldINFO.
            for (int i = 0; i < sampleLen; ++i)
                NEWINFO[4 + i] = samples[i];

            // Writes the base property directly, skipping the parsing setter below. The typed
            // properties are therefore set from the arguments here instead of being decoded.
            base.FieldINFO = NEWINFO;
            this.Index = index;
            this.AudioFlagsAndSampleBits = audioFlagsAndSampleBits;
            this.SampleFrequency = sampleFrequency;
            // Receives the argument rather than the copy held in FieldINFO, null included.
            this.Samples = samples;
        }

        /// <summary>
        /// Hides the base property so that assigning payload bytes also refreshes Index, flags,
        /// frequency and Samples.
        /// </summary>
        [DispId(51)]
        new public byte[] FieldINFO
        {
            get { return base.FieldINFO; }

            set
            {
                base.FieldINFO = value;

                // A null payload, or one shorter than the four header bytes, is still stored but
                // leaves the typed properties at their previous values.
                if (value != null && FieldINFO.Length >= 4)
                {
                    // The two index bytes are swapped because the payload is big-endian while
                    // BitConverter follows the machine's byte order. On a little-endian machine
                    // 0x01, 0x2C decodes to 300.
                    byte[] c = new byte[2];
                    c[1] = FieldINFO[0];
                    c[0] = FieldINFO[1];

                    // The unchecked cast turns 0xFFFF into -1, matching what Init writes for a
                    // negative index.
                    this.Index = (Int16)BitConverter.ToUInt16(c, 0);
                    this.AudioFlagsAndSampleBits = FieldINFO[2];
                    this.SampleFrequency = FieldINFO[3];

                    // Everything after the header is samples. A payload of exactly four bytes
                    // gives an empty array rather than null.
                    byte[] NEWSAMPLES = new byte[FieldINFO.Length - 4];
                    for (int i = 4; i < FieldINFO.Length; ++i)
                        NEWSAMPLES[i - 4] = FieldINFO[i];

                    this.Samples = NEWSAMPLES;
                }
            }
        }

        /// <summary>
        /// new hides Object.ToString instead of overriding it, so a call through an object-typed
        /// reference does not return this name.
        /// </summary>
        [DispId(52)]
        new public string ToString()
        {
            return "ExecuteAudioTrack";
        }

        [DispId(53)]
        new public IMessage Clone()
        {
            // The default constructor supplies FieldFT and FieldFC; only FieldPD and FieldINFO are
            // copied from this instance.
            ExecuteAudioTrack msg = new ExecuteAudioTrack();

            byte[] tempField = null;

            // Element-wise copy, so clone and original hold separate arrays; null stays null.
            if (this.FieldPD != null)
            {
                tempField = new byte[this.FieldPD.Length];

                for (int i = 0; i < this.FieldPD.Length; ++i)
                    tempField[i] = this.FieldPD[i];
            }

            msg.FieldPD = tempField;

            byte[] tempInfo = null;

            if (this.FieldINFO != null)
            {
                tempInfo = new byte[this.FieldINFO.Length];

                for (int i = 0; i < this.FieldINFO.Length; ++i)
                    tempInfo[i] = this.FieldINFO[i];
            }

            // Goes through this class's FieldINFO setter, so the clone's Index, flags, frequency
            // and Samples are decoded from the copied bytes.
            msg.FieldINFO = tempInfo;

            return msg;
        }
    }

    /// <summary>
    /// Same payload layout as ExecuteAudioTrack but with a four-byte length: FieldPD is 7 followed
    /// by the big-endian length, and FieldFT is set to 0x7F.
    /// </summary>
    [Guid("098036AA-7609-49F0-A948-F8C097FF0E6B")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseAudioTrackEx : AudioTrack, IMessage, IParse
    {
        /// <summary>
        /// Defaults to a zero four-byte length and no payload.
        /// </summary>
        public ResponseAudioTrackEx()
        {
            this.FieldFT = 0x7F;
            byte[] FC = { 0x74 };
            this.FieldFC = FC;
            byte[] DATA = { 7, 0, 0, 0, 0 };

            this.FieldPD = DATA;
        }

        public ResponseAudioTrackEx(UInt16 index, byte audioFlagsAndSampleBits,
            byte sampleFrequency, byte[] samples)
        {
            this.Init((Int16)index, audioFlagsAndSampleBits,
                sampleFrequency, ref samples);
        }

        [DispId(50)]
        public void Init(Int16 index, byte audioFlagsAndSampleBits,
            byte sampleFrequency, ref byte[] samples)
        {
            long sampleLen = 0;

            if (samples != null)
            {
                sampleLen = samples.Length;
            }

            // Example: 70000 samples give len 70004, written below as FieldPD {7, 0x00, 0x01,
            // 0x11, 0x74}.
            long len = sampleLen + 4;

            this.FieldFT = 0x7F;
            byte[] FC = { 0x74 };
            this.FieldFC = FC;
            byte[] DATA = { 7, (byte)(len >> 24),
                (byte)((len >> 16) & 0xFF), (byte)((len >> 8) & 0xFF),
                (byte)(len & 0xFF) };

            this.FieldPD = DATA;

            // Same five-field payload as ExecuteAudioTrack; only the length encoding in FieldPD
            // differs.
            byte[] NEWINFO = new byte[4 + sampleLen];
            NEWINFO[0] = (byte)(index >> 8);
            NEWINFO[1] = (byte)(index & 0xFF);
            NEWINFO[2] = audioFlagsAndSampleBits;
            NEWINFO[3] = sampleFrequency;

            for (int i = 0; i < sampleLen; ++i)
                NEWINFO[4 + i] = samples[i];

            // Bypasses the parsing setter, so the properties are assigned from the arguments just
            // below.
            base.FieldINFO = NEWINFO;
            this.Index = index;
            this.AudioFlagsAndSampleBits = audioFlagsAndSampleBits;
            this.SampleFrequency = sampleFrequency;
            this.Samples = samples;
        }

        [DispId(51)]
        new public byte[] FieldINFO
        {
            get { return base.FieldINFO; }

            set
            {
                // This setter leaves FieldPD alone, so a replaced payload keeps the old length
                // bytes.
                base.FieldINFO = value;

                if (value != null && FieldINFO.Length >= 4)
                {
                    byte[] c = new byte[2];
                    c[1] = FieldINFO[0];
                    c[0] = FieldINFO[1];

                    // Byte swap plus unchecked cast decodes the big-endian index, turning 0xFF
                    // 0xFF into -1 on a little-endian machine.
                    this.Index = (Int16)BitConverter.ToUInt16(c, 0);
                    this.AudioFlagsAndSampleBits = FieldINFO[2];
                    this.SampleFrequency = FieldINFO[3];

                    byte[] NEWSAMPLES = new byte[FieldINFO.Length - 4];
                    for (int i = 4; i < FieldINFO.Length; ++i)
                        NEWSAMPLES[i - 4] = FieldINFO[i];

                    this.Samples = NEWSAMPLES;
                }
            }
        }

        [DispId(52)]
        new public string ToString()
        {
            return "ResponseAudioTrackEx";
        }

        [DispId(53)]
        new public IMessage Clone()
        {
            // FieldPD is copied as is, not recomputed from the copied payload.
            ResponseAudioTrackEx msg = new ResponseAudioTrackEx();

            byte[] tempField = null;

            if (this.FieldPD != null)
            {
                tempField = new byte[this.FieldPD.Length];

                for (int i = 0; i < this.FieldPD.Length; ++i)
                    tempField[i] = this.FieldPD[i];
            }

            msg.FieldPD = tempField;

            byte[] tempInfo = null;

            if (this.FieldINFO != null)
            {
                tempInfo = new byte[this.FieldINFO.Length];

                for (int i = 0; i < this.FieldINFO.Length; ++i)
                    tempInfo[i] = this.FieldINFO[i];
            }

            msg.FieldINFO = tempInfo;

            return msg;
        }
    }

    /// <summary>
    /// Shares FieldFT 0x7D with ExecuteAudioTrack but uses the four-byte length, and its FieldINFO
    /// setter also rewrites that length.
    /// </summary>
    [Guid("76E6AFD9-C3B5-4C96-BE44-2B54F50B6AE0")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteAudioTrackEx : AudioTrack, IMessage, IParse
    {
        /// <summary>
        /// Defaults to a zero four-byte length and no payload.
        /// </summary>
        public ExecuteAudioTrackEx()
        {
            this.FieldFT = 0x7D;
            byte[] FC = { 0x74 };
            this.FieldFC = FC;
            byte[] DATA = { 7, 0, 0, 0, 0 };

            this.FieldPD = DATA;
        }

        public ExecuteAudioTrackEx(UInt16 index, byte audioFlagsAndSampleBits,
            byte sampleFrequency, byte[] samples)
        {
            this.Init((Int16)index, audioFlagsAndSampleBits,
                sampleFrequency, ref samples);
        }

        [DispId(50)]
        public void Init(Int16 index, byte audioFlagsAndSampleBits,
            byte sampleFrequency, ref byte[] samples)
        {
            long sampleLen = 0;

            if (samples != null)
            {
                sampleLen = samples.Length;
            }

            // Four header bytes plus samples; for example, 10 samples give len 14 and FieldPD {7,
            // 0, 0, 0, 14}.
            long len = sampleLen + 4;

            this.FieldFT = 0x7D;
            byte[] FC = { 0x74 };
            this.FieldFC = FC;
            byte[] DATA = { 0x7, (byte)(len >> 24),
                (byte)((len >> 16) & 0xFF), (byte)((len >> 8) & 0xFF),
                (byte)(len & 0xFF)};

            this.FieldPD = DATA;

            byte[] NEWINFO = new byte[4 + sampleLen];
            NEWINFO[0] = (byte)(index >> 8);
            NEWINFO[1] = (byte)(index & 0xFF);
            NEWINFO[2] = audioFlagsAndSampleBits;
            NEWINFO[3] = sampleFrequency;

            for (int i = 0; i < sampleLen; ++i)
                NEWINFO[4 + i] = samples[i];

            // Bypasses the setter, so the length written just above comes from the sample count
            // rather than from the setter's recomputation; both give the same value.
            base.FieldINFO = NEWINFO;
            this.Index = index;
            this.AudioFlagsAndSampleBits = audioFlagsAndSampleBits;
            this.SampleFrequency = sampleFrequency;
            this.Samples = samples;
        }

        [DispId(51)]
        new public byte[] FieldINFO
        {
            get { return base.FieldINFO; }

            set
            {
                base.FieldINFO = value;

                // Null or short payloads change neither the properties nor FieldPD.
                if (value != null && FieldINFO.Length >= 4)
                {
                    byte[] c = new byte[2];
                    c[1] = FieldINFO[0];
                    c[0] = FieldINFO[1];

                    this.Index = (Int16)BitConverter.ToUInt16(c, 0);
                    this.AudioFlagsAndSampleBits = FieldINFO[2];
                    this.SampleFrequency = FieldINFO[3];

                    byte[] NEWSAMPLES = new byte[FieldINFO.Length - 4];
                    for (int i = 4; i < FieldINFO.Length; ++i)
                        NEWSAMPLES[i - 4] = FieldINFO[i];

                    this.Samples = NEWSAMPLES;

                    // Recomputes FieldPD from the payload size, so assigning FieldINFO keeps the
                    // length in step. For example, a 104-byte payload gives {7, 0, 0, 0, 0x68}.
                    UInt32 size = Convert.ToUInt32(FieldINFO.Length);
                    byte[] newLength = { 0x7, Convert.ToByte(size >> 24),
                        Convert.ToByte((size >> 16) & 0xFF),
                        Convert.ToByte((size >> 8) & 0xFF), Convert.ToByte(size & 0xFF)};

                    this.FieldPD = newLength;
                }
            }
        }

        [DispId(52)]
        new public string ToString()
        {
            return "ExecuteAudioTrackEx";
        }

        [DispId(53)]
        new public IMessage Clone()
        {
            ExecuteAudioTrackEx msg = new ExecuteAudioTrackEx();

            byte[] tempField = null;

            if (this.FieldPD != null)
            {
                tempField = new byte[this.FieldPD.Length];

                for (int i = 0; i < this.FieldPD.Length; ++i)
                    tempField[i] = this.FieldPD[i];
            }

            // The copied FieldPD is replaced when FieldINFO is assigned below, unless the payload
            // is null or shorter than four bytes.
            msg.FieldPD = tempField;

            byte[] tempInfo = null;

            if (this.FieldINFO != null)
            {
                tempInfo = new byte[this.FieldINFO.Length];

                for (int i = 0; i < this.FieldINFO.Length; ++i)
                    tempInfo[i] = this.FieldINFO[i];
            }

            msg.FieldINFO = tempInfo;

            return msg;
        }
    }
    #endregion

    #region AudioTrack

    /// <summary>
    /// Base for language-aware audio messages. It adds a language byte after the index, making a
    /// five-byte header: index 2, language 1, flags 1, frequency 1.
    /// </summary>
    [Guid("8E4A1B4A-184B-44d8-923C-E8D3FCFA8BE9")]
    public class LangAudioTrack : Message, IMessage, IParse
    {
        /// <summary>
        /// Filled either by a subclass Init or by the FieldINFO setter. The setters are internal,
        /// so code outside the assembly changes these values only through those two paths.
        /// </summary>
        private Int16 _index = 0;
        private byte _languageIndex = 0;
        private byte _audioFlagsAndSampleBits = 0;
        private byte _sampleFrequency = 0;
        private byte[] _samples;

        [DispId(40)]
        public Int16 Index
        {
            get { return _index; }
            internal set { _index = value; }
        }

        [DispId(41)]
        public byte LanguageIndex
        {
            get { return _languageIndex; }
            internal set { _languageIndex = value; }
        }

        [DispId(42)]
        public byte AudioFlagsAndSampleBits
        {
            get { return _audioFlagsAndSampleBits; }
            internal set { _audioFlagsAndSampleBits = value; }
        }

        [DispId(43)]
        public byte SampleFrequency
        {
            get { return _sampleFrequency; }
            internal set { _sampleFrequency = value; }
        }

        [DispId(44)]
        public byte[] Samples
        {
            get { return _samples; }
            internal set { _samples = value; }
        }

        [DispId(45)]
        new public byte[] FieldINFO
        {
            get { return base.FieldINFO; }

            set
            {
                base.FieldINFO = value;

                // Requires all five header bytes. Null or shorter payloads are stored without
                // touching the properties.
                if (value != null && FieldINFO.Length >= 5)
                {
                    byte[] c = new byte[2];
                    c[1] = FieldINFO[0];
                    c[0] = FieldINFO[1];

                    // Decodes as signed, so 0xFF 0xFF gives -1, matching the Int16 that Init
                    // writes.
                    this.Index = BitConverter.ToInt16(c, 0);
                    this.LanguageIndex = FieldINFO[2];
                    this.AudioFlagsAndSampleBits = FieldINFO[3];
                    this.SampleFrequency = FieldINFO[4];

                    // For example, a 15-byte payload yields 10 samples starting at offset 5.
                    byte[] NEWSAMPLES = new byte[FieldINFO.Length - 5];
                    for (int i = 5; i < FieldINFO.Length; ++i)
                        NEWSAMPLES[i - 5] = FieldINFO[i];

                    this.Samples = NEWSAMPLES;
                }
            }
        }

        #region IMessage Members

        [DispId(46)]
        new public string ToString()
        {
            return "LangAudioTrack";
        }

        [DispId(47)] 
        new public IMessage Clone()
        {
            // There is no constructor here, so only FieldPD and FieldINFO are carried into the
            // clone.
            LangAudioTrack msg = new LangAudioTrack();

            byte[] tempField = null;

            if (this.FieldPD != null)
            {
                tempField = new byte[this.FieldPD.Length];

                for (int i = 0; i < this.FieldPD.Length; ++i)
                    tempField[i] = this.FieldPD[i];
            }

            msg.FieldPD = tempField;

            byte[] tempInfo = null;

            if (this.FieldINFO != null)
            {
                tempInfo = new byte[this.FieldINFO.Length];

                for (int i = 0; i < this.FieldINFO.Length; ++i)
                    tempInfo[i] = this.FieldINFO[i];
            }

            // Uses this class's setter, so the clone's typed properties are decoded from the
            // copied payload.
            msg.FieldINFO = tempInfo;

            return msg;
        }

        #endregion
    }

    /// <summary>
    /// Request message with fixed FieldPD {0} and no payload. It inherits the five-byte decoding,
    /// which runs whenever FieldINFO is assigned.
    /// </summary>
    [Guid("623860C1-8177-426a-A137-4138FF5B9BCB")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class AskLangAudioTrack : LangAudioTrack, IMessage, IParse
    {
        public AskLangAudioTrack()
        {
            this.FieldFT = 0x7E;
            byte[] FC = { 0x73 };
            this.FieldFC = FC;
            byte[] DATA = { 0x0 };

            this.FieldPD = DATA;
        }

        [DispId(50)]
        new public string ToString()
        {
            return "AskLangAudioTrack";
        }

        [DispId(51)]
        new public IMessage Clone()
        {
            // The payload is copied through LangAudioTrack's FieldINFO setter, so it is decoded
            // with the language layout.
            AskLangAudioTrack msg = new AskLangAudioTrack();

            byte[] tempField = null;

            if (this.FieldPD != null)
            {
                tempField = new byte[this.FieldPD.Length];

                for (int i = 0; i < this.FieldPD.Length; ++i)
                    tempField[i] = this.FieldPD[i];
            }

            msg.FieldPD = tempField;

            byte[] tempInfo = null;

            if (this.FieldINFO != null)
            {
                tempInfo = new byte[this.FieldINFO.Length];

                for (int i = 0; i < this.FieldINFO.Length; ++i)
                    tempInfo[i] = this.FieldINFO[i];
            }

            msg.FieldINFO = tempInfo;

            return msg;
        }
    }

    [Guid("1A91C3D5-E4E9-41aa-92BC-E42494E80A41")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ResponseLangAudioTrack : LangAudioTrack, IMessage, IParse
    {
        /// <summary>
        /// Defaults to zero two-byte length bytes. The argument constructor chains here first
        /// because Init never sets FieldFT.
        /// </summary>
        public ResponseLangAudioTrack()
        {
            this.FieldFT = 0x7F;
            byte[] FC1 = { 0x73 };
            this.FieldFC = FC1;
            byte[] DATA = { 0x5, 0, 0 };

            this.FieldPD = DATA;
        }

        /// <summary>
        /// The unsigned index is reinterpreted as Int16, so 65535 becomes -1 before encoding.
        /// </summary>
        public ResponseLangAudioTrack(
            UInt16 index, byte languageIndex, byte audioFlagsAndSampleBits, byte sampleFrequency,
            byte[] samples) : this()
        {
            this.Init((Int16)index, languageIndex, audioFlagsAndSampleBits,
                sampleFrequency, samples);
        }

        /// <summary>
        /// Keeps whatever FieldFT the instance already has, so on a default-constructed object it
        /// remains 0x7F.
        /// </summary>
        [DispId(51)]
        public void Init(Int16 index, byte languageIndex, byte audioFlagsAndSampleBits,
            byte sampleFrequency, byte[] samples)
        {
            long sampleLen = 0;

            if (samples != null)
                sampleLen = samples.Length;

            long len = sampleLen + 5; // flags(1) + index(2) + langaugeIndex(1) + sampleFrequency(1)

            // 115 is the same byte as the 0x73 set by the constructor, so FieldFC's value is
            // unchanged.
            byte[] FC = { 115 };
            this.FieldFC = FC;
            // For example, 10 samples give len 15 and FieldPD {5, 0, 15}. The two length bytes
            // limit samples to 65530.
            byte[] DATA = { 0x5, (byte)(len >> 8),
                (byte)(len & 0xFF) };
            this.FieldPD = DATA;

            byte[] NEWINFO = new byte[5 + sampleLen];
            // Casting to UInt16 first makes the shift logical: -1 becomes 65535 and encodes as
            // 0xFF 0xFF.
            NEWINFO[0] = (byte)((UInt16)index >> 8);
            NEWINFO[1] = (byte)((UInt16)index & 0xFF);
            NEWINFO[2] = languageIndex;
            NEWINFO[3] = audioFlagsAndSampleBits;
            NEWINFO[4] = sampleFrequency;

            for (int i = 0; i < sampleLen; ++i)
                NEWINFO[5 + i] = samples[i];

            // Bypasses the parsing setter. Samples below stores the caller's array reference
            // through LangAudioTrack's setter, so later edits to that array show in Samples but
            // not in FieldINFO.
            base.FieldINFO = NEWINFO;
            this.Index = index;
            this.LanguageIndex = languageIndex;
            this.AudioFlagsAndSampleBits = audioFlagsAndSampleBits;
            this.SampleFrequency = sampleFrequency;
            // A null argument leaves Samples null, whereas parsing a five-byte payload gives an
            // empty array.
            this.Samples = samples;
        }

        [DispId(52)]
        new public byte[] FieldINFO
        {
            get { return base.FieldINFO; }

            set
            {
                base.FieldINFO = value;

                // Null or short payloads are stored but leave the properties as they were.
                if ((value != null) && (FieldINFO.Length >= 5))
                {
                    byte[] c = new byte[2];
                    c[1] = FieldINFO[0];
                    c[0] = FieldINFO[1];

                    this.Index = BitConverter.ToInt16(c, 0);
                    this.LanguageIndex = FieldINFO[2];
                    this.AudioFlagsAndSampleBits = FieldINFO[3];
                    this.SampleFrequency = FieldINFO[4];

                    byte[] NEWSAMPLES = new byte[FieldINFO.Length - 5];
                    for (int i = 5; i < FieldINFO.Length; ++i)
                        NEWSAMPLES[i - 5] = FieldINFO[i];

                    this.Samples = NEWSAMPLES;
                }
            }
        }

        [DispId(53)]
        new public string ToString()
        {
            return "ResponseLangAudioTrack";
        }

        [DispId(54)]
        new public IMessage Clone()
        {
            // The clone's FieldFT and FieldFC come from the default constructor; its properties
            // are re-decoded from the copied payload.
            ResponseLangAudioTrack msg = new ResponseLangAudioTrack();

            byte[] tempField = null;

            if (this.FieldPD != null)
            {
                tempField = new byte[this.FieldPD.Length];

                for (int i = 0; i < this.FieldPD.Length; ++i)
                    tempField[i] = this.FieldPD[i];
            }

            msg.FieldPD = tempField;

            byte[] tempInfo = null;

            if (this.FieldINFO != null)
            {
                tempInfo = new byte[this.FieldINFO.Length];

                for (int i = 0; i < this.FieldINFO.Length; ++i)
                    tempInfo[i] = this.FieldINFO[i];
            }

            msg.FieldINFO = tempInfo;

            return msg;
        }
    }

    [Guid("3713604A-EF84-41db-9C24-BB2D0A1DCCDD")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteLangAudioTrack : LangAudioTrack, IMessage, IParse
    {
        /// <summary>
        /// Defaults to zero two-byte length bytes. FieldFC is set as 115, the same byte as 0x73.
        /// </summary>
        public ExecuteLangAudioTrack()
        {
            this.FieldFT = 0x7D;
            byte[] FC = { 115 };
            this.FieldFC = FC;
            byte[] DATA = { 0x5, 0, 0 };

            this.FieldPD = DATA;
        }

        /// <summary>
        /// Chains to the default constructor so FieldFT is set, since Init never sets it.
        /// </summary>
        public ExecuteLangAudioTrack(
            UInt16 index, byte languageIndex, byte audioFlagsAndSampleBits, byte sampleFrequency,
            byte[] samples) : this()
        {
            this.Init((Int16)index, languageIndex, audioFlagsAndSampleBits,
                sampleFrequency, ref samples);
        }

        /// <summary>
        /// Same encoding as ResponseLangAudioTrack.Init. samples is passed by ref but never
        /// reassigned.
        /// </summary>
        [DispId(50)]
        public void Init(Int16 index, byte languageIndex, byte audioFlagsAndSampleBits,
            byte sampleFrequency, ref byte[] samples)
        {
            long sampleLen = 0;

            if (samples != null)
                sampleLen = samples.Length;

            // For example, 300 samples give len 305, written below as {5, 0x01, 0x31}.
            long len = sampleLen + 5; // flags(1) + index(2) + langaugeIndex(1) + sampleFrequency(1)

            byte[] FC = { 115 };
            this.FieldFC = FC;
            byte[] DATA = { 0x5, (byte)(len >> 8),
                (byte)(len & 0xFF)};

            this.FieldPD = DATA;

            byte[] NEWINFO = new byte[5 + sampleLen];
            NEWINFO[0] = (byte)((UInt16)index >> 8);
            NEWINFO[1] = (byte)((UInt16)index & 0xFF);
            NEWINFO[2] = languageIndex;
            NEWINFO[3] = audioFlagsAndSampleBits;
            NEWINFO[4] = sampleFrequency;

            for (int i = 0; i < sampleLen; ++i)
                NEWINFO[5 + i] = samples[i];

            // Bypasses the parsing setter. Samples then holds the caller's array, not the copy in
            // FieldINFO.
            base.FieldINFO = NEWINFO;
            this.Index = index;
            this.LanguageIndex = languageIndex;
            this.AudioFlagsAndSampleBits = audioFlagsAndSampleBits;
            this.SampleFrequency = sampleFrequency;
            this.Samples = samples;
        }

        [DispId(51)]
        new public byte[] FieldINFO
        {
            get { return base.FieldINFO; }

            set
            {
                base.FieldINFO = value;

                // Requires the full five-byte header before any property is overwritten.
                if (value != null && FieldINFO.Length >= 5)
                {
                    byte[] c = new byte[2];
                    c[1] = FieldINFO[0];
                    c[0] = FieldINFO[1];

                    this.Index = BitConverter.ToInt16(c, 0);
                    this.LanguageIndex = FieldINFO[2];
                    this.AudioFlagsAndSampleBits = FieldINFO[3];
                    this.SampleFrequency = FieldINFO[4];

                    byte[] NEWSAMPLES = new byte[FieldINFO.Length - 5];
                    for (int i = 5; i < FieldINFO.Length; ++i)
                        NEWSAMPLES[i - 5] = FieldINFO[i];

                    this.Samples = NEWSAMPLES;
                }
            }
        }

        [DispId(52)]
        new public string ToString()
        {
            return "ExecuteLangAudioTrack";
        }

        [DispId(53)]
        new public IMessage Clone()
        {
            // Only FieldPD and FieldINFO are copied; FieldFT and FieldFC come from the default
            // constructor.
            ExecuteLangAudioTrack msg = new ExecuteLangAudioTrack();

            byte[] tempField = null;

            if (this.FieldPD != null)
            {
                tempField = new byte[this.FieldPD.Length];

                for (int i = 0; i < this.FieldPD.Length; ++i)
                    tempField[i] = this.FieldPD[i];
            }

            msg.FieldPD = tempField;

            byte[] tempInfo = null;

            if (this.FieldINFO != null)
            {
                tempInfo = new byte[this.FieldINFO.Length];

                for (int i = 0; i < this.FieldINFO.Length; ++i)
                    tempInfo[i] = this.FieldINFO[i];
            }

            msg.FieldINFO = tempInfo;

            return msg;
        }
    }

    #endregion

    #region Go2Cfg

    /**
        <summary>Go to configuration mode.</summary>
    */
    [Guid("F7A2CC45-5992-4fc8-A0B3-D6CFA2ACCA77")]
    public class Go2Cfg : Message, IMessage, IParse
    {
        /// <summary>
        /// new hides Object.ToString, so a call through an object-typed reference does not return
        /// this name.
        /// </summary>
        [DispId(40)]
        new public string ToString()
        {
            return "Go2Cfg";
        }

        [DispId(41)]
        new public IMessage Clone()
        {
            // Go2Cfg has no constructor and no hiding FieldINFO, so the clone carries copied bytes
            // only and nothing is decoded.
            Go2Cfg msg = new Go2Cfg();

            byte[] tempField = null;

            if (this.FieldPD != null)
            {
                tempField = new byte[this.FieldPD.Length];

                for (int i = 0; i < this.FieldPD.Length; ++i)
                    tempField[i] = this.FieldPD[i];
            }

            msg.FieldPD = tempField;

            byte[] tempInfo = null;

            if (this.FieldINFO != null)
            {
                tempInfo = new byte[this.FieldINFO.Length];

                for (int i = 0; i < this.FieldINFO.Length; ++i)
                    tempInfo[i] = this.FieldINFO[i];
            }

            msg.FieldINFO = tempInfo;

            return msg;
        }
    }

    /// <summary>
    /// Fixed command with FieldFC {2}, FieldPD {0} and no payload.
    /// </summary>
    [Guid("0AA39239-4470-4a0a-B5B2-622E7E85D05A")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteGo2Cfg : Go2Cfg, IMessage, IParse
    {
        public ExecuteGo2Cfg()
        {
            this.FieldFT = 0x7D;
            byte[] FC = { 0x2 };
            this.FieldFC = FC;
            byte[] DATA = { 0x0 };

            this.FieldPD = DATA;
        }

        [DispId(50)]
        new public string ToString()
        {
            return "ExecuteGo2Cfg";
        }

        [DispId(51)]
        new public IMessage Clone()
        {
            // A payload is copied only if one was assigned after construction; the default
            // instance has none.
            ExecuteGo2Cfg msg = new ExecuteGo2Cfg();

            byte[] tempField = null;

            if (this.FieldPD != null)
            {
                tempField = new byte[this.FieldPD.Length];

                for (int i = 0; i < this.FieldPD.Length; ++i)
                    tempField[i] = this.FieldPD[i];
            }

            msg.FieldPD = tempField;

            byte[] tempInfo = null;

            if (this.FieldINFO != null)
            {
                tempInfo = new byte[this.FieldINFO.Length];

                for (int i = 0; i < this.FieldINFO.Length; ++i)
                    tempInfo[i] = this.FieldINFO[i];
            }

            msg.FieldINFO = tempInfo;

            return msg;
        }
    }

    /// <summary>
    /// Variant with FieldPD {1} and a caller-supplied payload that defaults to the single byte {0}.
    /// </summary>
    [Guid("4BFE4D5A-CB28-4834-A2D4-4CEA317AC93E")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteGo2CfgEx : Go2Cfg, IMessage, IParse
    {
        public ExecuteGo2CfgEx()
        {
            this.FieldFT = 0x7D;
            byte[] FC = { 2 };
            this.FieldFC = FC;
            byte[] DATA = { 1 };

            this.FieldPD = DATA;

            byte[] INFO = { 0 };

            // Go2Cfg does not hide FieldINFO, so this sets the inherited property and nothing is
            // parsed.
            this.FieldINFO = INFO;
        }

        /// <summary>
        /// Chains to the default constructor so FieldFT is set before Init, which never sets it.
        /// </summary>
        public ExecuteGo2CfgEx(byte[] info) : this()
        {
            this.Init(ref info);
        }

        /// <summary>
        /// Resets FieldFC and FieldPD and replaces the payload with a copy of info. info is passed
        /// by ref but not reassigned.
        /// </summary>
        [DispId(50)]
        public void Init(ref byte[] info)
        {
            byte[] FC = { 2 };
            this.FieldFC = FC;
            byte[] DATA = { 1 };

            this.FieldPD = DATA;

            byte[] tempInfo = null;

            // A null info replaces the default {0} payload with null, and an empty array stays
            // empty.
            if (info != null)
            {
                tempInfo = new byte[info.Length];

                for (int i = 0; i < info.Length; ++i)
                    tempInfo[i] = info[i];
            }

            this.FieldINFO = tempInfo;
        }

        [DispId(51)]
        new public string ToString()
        {
            return "ExecuteGo2CfgEx";
        }

        [DispId(52)]
        new public IMessage Clone()
        {
            // The clone starts with the {0} payload from the constructor, which the copied payload
            // below then replaces, null included.
            ExecuteGo2CfgEx msg = new ExecuteGo2CfgEx();

            byte[] tempField = null;

            if (this.FieldPD != null)
            {
                tempField = new byte[this.FieldPD.Length];

                for (int i = 0; i < this.FieldPD.Length; ++i)
                    tempField[i] = this.FieldPD[i];
            }

            msg.FieldPD = tempField;

            byte[] tempInfo = null;

            if (this.FieldINFO != null)
            {
                tempInfo = new byte[this.FieldINFO.Length];

                for (int i = 0; i < this.FieldINFO.Length; ++i)
                    tempInfo[i] = this.FieldINFO[i];
            }

            msg.FieldINFO = tempInfo;

            return msg;
        }
    }
    #endregion
}
