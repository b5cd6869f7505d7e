/*
 * Builds and parses command frames for three kinds of data: an SD source record, a ringtone record
 * and an RGB icon bitmap in normal and large forms. Each record has a base class derived from
 * Message and Ask, Response and Execute subclasses. The subclass constructors fix FieldFT, FieldFC
 * and FieldPD, and those values decide how FieldINFO is built. Values are sent as typed
 * properties, which are packed into FieldINFO bytes with 16-bit numbers high byte first. Received
 * FieldINFO bytes go through a hiding FieldINFO setter that unpacks them back into the properties,
 * and Clone builds a new frame of the same subclass.
 */
using System;
using System.Runtime.InteropServices;
namespace Nit.Pelsario
{
    namespace Comm
    {
        namespace Command
        {
            // ***********************************
            // ***********************************
            // SD source info
            // ***********************************
            // ***********************************
            [Guid("12CAEFD0-EA62-41cb-9104-268A739207C2")]
            public class SDSourceInfo : Message, IMessage, IParse
            {

                /// <summary>
                /// First byte of FieldINFO, and the only payload byte when the frame type is 0x7E.
                /// </summary>
                [DispId(40)]
                public byte Id_source;
                /// <summary>
                /// Second FieldINFO byte; it is present only in the four-byte layout.
                /// </summary>
                [DispId(41)]
                public byte Source_address;
                /// <summary>
                /// Sent as FieldINFO bytes 2 and 3, high byte first.
                /// </summary>
                [DispId(42)]
                public UInt16 Text;

                /// <summary>
                /// Stores the raw bytes and then unpacks them: one or more bytes sets Id_source,
                /// and four or more also set Source_address and Text. With two or three bytes only
                /// Id_source changes, and null or empty input leaves every field as it was.
                /// </summary>
                [DispId(49)]
                public new byte[] FieldINFO
                {
                    get { return base.FieldINFO; }
                    set
                    {
                        base.FieldINFO = value;
                        if (value != null)
                        {
                            if (value.Length >= 1)
                            {

                                Id_source = value[0];
                                if (value.Length >= 4)
                                {
                                    Source_address = value[1];
                                    // The bytes are swapped so that BitConverter, on a
                                    // little-endian host, reads value[2] as the high byte:
                                    // value[2]=0x12 and value[3]=0x34 give arr {0x34,0x12}, so
                                    // Text is 0x1234.
                                    byte[] arr = { value[3], value[2] };
                                    Text = BitConverter.ToUInt16(arr, 0);
                                }
                            }
                        }
                    }
                }




                public SDSourceInfo() { }

                /// <summary>
                /// Copies the five frame fields from another instance. FieldINFO is assigned
                /// through the hiding setter, so Id_source, Source_address and Text are parsed
                /// again from those bytes.
                /// </summary>
                protected SDSourceInfo(SDSourceInfo si)
                {
                    FieldFT = si.FieldFT;
                    FieldFC = si.FieldFC;
                    FieldPD = si.FieldPD;
                    FieldINFO = si.FieldINFO;
                    FieldFCS = si.FieldFCS;
                }


                /// <summary>
                /// Sets all three fields and rebuilds FieldINFO. FieldFT and FieldPD must already
                /// be set, because UpdateFieldINFO chooses the layout from them.
                /// </summary>
                [DispId(50)]
                public void Init(byte id_source, byte source_address, UInt16 text)
                {
                    Id_source = id_source;
                    Source_address = source_address;
                    Text = text;
                    UpdateFieldINFO();

                }
                /// <summary>
                /// Rebuilds FieldINFO from the current field values without changing them. It is
                /// called from the ask constructor once FieldFT is 0x7E.
                /// </summary>
                [DispId(51)]
                public void InitAsk()
                {
                    UpdateFieldINFO();
                }

                [DispId(53)]
                public IMessage Clone()
                {
                    // The copy constructor carries the frame bytes over, and the copy's fields are
                    // parsed again from FieldINFO.
                    return new SDSourceInfo(this);
                }

                /// <summary>
                /// Declared with new, so it hides object.ToString. Calls made through an object or
                /// Message reference do not return this name.
                /// </summary>
                [DispId(54)]
                new public string ToString()
                {
                    return "SDSourceInfo";

                }

                /// <summary>
                /// Writes base.FieldINFO directly, so the hiding setter does not run and the fields
                /// are not parsed back. With FieldFT 0x7E the payload is one byte, or null when
                /// FieldPD[0] is zero. Any other frame type gets the full four-byte layout.
                /// </summary>
                protected void UpdateFieldINFO()
                {
                    if (FieldFT == 0x7E)
                    {
                        // FieldPD[0] is widened to 16 bits through BitConverter. On a
                        // little-endian host the value equals FieldPD[0], so a length byte of 1
                        // selects the one-byte payload. FieldPD must hold at least one byte here.
                        byte[] arr = { FieldPD[0], 0 };
                        if (BitConverter.ToUInt16(arr, 0) >= 1)
                        {
                            base.FieldINFO = new byte[1];
                            base.FieldINFO[0] = Id_source;
                        }
                        else
                        {
                            // A zero length byte in an ask frame means no payload at all.
                            base.FieldINFO = null;
                        }

                    }
                    else
                    {
                        // Id_source 2, Source_address 5 and Text 0x0102 give {0x02, 0x05, 0x01,
                        // 0x02}.
                        base.FieldINFO = new byte[4];
                        base.FieldINFO[0] = Id_source;
                        base.FieldINFO[1] = Source_address;
                        base.FieldINFO[2] = (byte)(Text >> 8);
                        base.FieldINFO[3] = (byte)(Text);
                    }


                    // Called only after FieldINFO has been replaced, so it works on the new
                    // contents.
                    this.CalculateFCS();
                }
            }




            /// <summary>
            /// Ask variant: FieldFT 0x7E, FieldFC {0xF0,0x02}, and a one-byte payload holding only
            /// Id_source.
            /// </summary>
            [ClassInterface(ClassInterfaceType.AutoDual)]
            [Guid("79E4E20C-1938-403c-9EB5-2C2812C0EDEA")]
            public class AskSDSourceInfo : SDSourceInfo, IMessage, IParse
            {
                public AskSDSourceInfo()
                {
                    FieldFT = 0x7E;
                    FieldFC = new byte[2] { 0xF0, 0x02 };
                    FieldPD = new byte[1] { 1 };

                    // Must run after FieldFT and FieldPD are set. With PD {1} it produces
                    // FieldINFO {Id_source}, which is {0} on a new instance.
                    InitAsk();
                }

                /// <summary>
                /// Used only by Clone, so the copy keeps the frame bytes of this instance.
                /// </summary>
                private AskSDSourceInfo(SDSourceInfo si)
                    : base(si)
                {
                }

                [DispId(60)]
                new public IMessage Clone()
                {
                    // Hides the base Clone so the copy keeps the AskSDSourceInfo type.
                    return new AskSDSourceInfo(this);
                }
                [DispId(61)]
                new public string ToString()
                {
                    return "AskSDSourceInfo";
                }
            }


            /// <summary>
            /// Response variant: FieldFT 0x7F, the same FieldFC as the ask, and a four-byte
            /// payload.
            /// </summary>
            [ClassInterface(ClassInterfaceType.AutoDual)]
            [Guid("C8C8545D-DEC8-4f19-8812-5DD6699285E5")]
            public class ResponseSDSourceInfo : SDSourceInfo, IMessage, IParse
            {
                public ResponseSDSourceInfo()
                {
                    FieldFT = 0x7F;
                    FieldFC = new byte[2] { 0xF0, 0x02 };
                    // The parameterless form leaves FieldINFO unset, ready for received bytes to
                    // be assigned through FieldINFO.
                    FieldPD = new byte[1] { 4 };
                }
                public ResponseSDSourceInfo(byte id_source, byte source_address, UInt16 text)
                {
                    FieldFT = 0x7F;
                    FieldFC = new byte[2] { 0xF0, 0x02 };
                    FieldPD = new byte[1] { 4 };

                    // FieldFT is already 0x7F, so Init builds the four-byte layout and not the ask
                    // layout.
                    Init(id_source, source_address, text);
                }


                private ResponseSDSourceInfo(SDSourceInfo si)
                    : base(si)
                {
                }

                [DispId(60)]
                new public IMessage Clone()
                {
                    // Builds the copy from the current field values, so FieldINFO is packed again
                    // from those fields rather than copied as bytes.
                    return new ResponseSDSourceInfo(Id_source, Source_address, Text);
                }
                [DispId(61)]
                new public string ToString()
                {
                    return "ResponseSDSourceInfo";
                }
            }



            /// <summary>
            /// Execute variant: FieldFT 0x7D, otherwise laid out exactly like the response.
            /// </summary>
            [ClassInterface(ClassInterfaceType.AutoDual)]
            [Guid("44CCD805-B1DC-4de4-BFDE-E1F6A37134E6")]
            public class ExecuteSDSourceInfo : SDSourceInfo, IMessage, IParse
            {
                public ExecuteSDSourceInfo()
                {
                    // Any FieldFT other than 0x7E gives the four-byte payload in UpdateFieldINFO.
                    FieldFT = 0x7D;
                    FieldFC = new byte[2] { 0xF0, 0x02 };
                    FieldPD = new byte[1] { 4 };
                }
                public ExecuteSDSourceInfo(byte id_source, byte source_address, UInt16 text)
                {
                    FieldFT = 0x7D;
                    FieldFC = new byte[2] { 0xF0, 0x02 };
                    FieldPD = new byte[1] { 4 };

                    Init(id_source, source_address, text);
                }


                private ExecuteSDSourceInfo(SDSourceInfo si)
                    : base(si)
                {
                }
                [DispId(60)]
                new public IMessage Clone()
                {
                    // As in the response, the copy is packed again from the fields through Init.
                    return new ExecuteSDSourceInfo(Id_source, Source_address, Text);
                }
                [DispId(61)]
                new public string ToString()
                {
                    return "ExecuteSDSourceInfo";
                }
            }







            // ***********************************
            // ***********************************
            // Ringtone info
            // ***********************************
            // ***********************************
            [Guid("91ACFD6D-D125-4435-AFF0-4BE7E7743EBE")]
            public class RingtoneInfo : Message, IMessage, IParse
            {

                /// <summary>
                /// First FieldINFO byte, and the only payload byte in an ask frame.
                /// </summary>
                [DispId(40)]
                public byte RingtoneEvent;
                /// <summary>
                /// Sent as FieldINFO bytes 1 and 2, high byte first.
                /// </summary>
                [DispId(41)]
                public UInt16 RingtoneIndex;


                /// <summary>
                /// Stores the raw bytes and unpacks them. One byte sets RingtoneEvent, and three or
                /// more also set RingtoneIndex; with two bytes the index keeps its previous value.
                /// </summary>
                [DispId(49)]
                public new byte[] FieldINFO
                {
                    get { return base.FieldINFO; }
                    set
                    {
                        base.FieldINFO = value;
                        if (value != null)
                        {
                            if (value.Length >= 1)
                            {
                                RingtoneEvent = value[0];
                                // value[1]=0x00 and value[2]=0x07 give arr {0x07,0x00}, which
                                // reads as index 7 on a little-endian host.
                                if (value.Length >= 3)
                                {
                                    byte[] arr = { value[2], value[1] };
                                    RingtoneIndex = BitConverter.ToUInt16(arr, 0);
                                }
                            }                          
                        }
                    }
                }


                public RingtoneInfo() { }

                /// <summary>
                /// Copies the frame fields, and the hiding setter parses RingtoneEvent and
                /// RingtoneIndex again from the copied FieldINFO.
                /// </summary>
                protected RingtoneInfo(RingtoneInfo si)
                {
                    FieldFT = si.FieldFT;
                    FieldFC = si.FieldFC;
                    FieldPD = si.FieldPD;
                    FieldINFO = si.FieldINFO;
                    FieldFCS = si.FieldFCS;
                }


                /// <summary>
                /// Stores both values and packs them. FieldFT must be set first, because it selects
                /// the one-byte or the three-byte layout.
                /// </summary>
                [DispId(50)]
                public void Init(byte ringtone_event, UInt16 ringtone_index)
                {
                    RingtoneEvent = ringtone_event;
                    RingtoneIndex = ringtone_index;
                    UpdateFieldINFO();
                }
                [DispId(51)]
                public void InitAsk()
                {
                    UpdateFieldINFO();
                }

                [DispId(53)]
                public IMessage Clone()
                {
                    return new RingtoneInfo(this);
                }

                [DispId(54)]
                new public string ToString()
                {
                    return "RingtoneInfo";
                }

                /// <summary>
                /// The same scheme as the SD source record. Frame type 0x7E gives {RingtoneEvent},
                /// or null when the length byte is zero. Any other type gives the event followed by
                /// the index, high byte first.
                /// </summary>
                protected void UpdateFieldINFO()
                {
                    if (FieldFT == 0x7E)
                    {
                        byte[] arr = { FieldPD[0], 0 };
                        if (BitConverter.ToUInt16(arr, 0) >= 1)
                        {
                            base.FieldINFO = new byte[1];
                            base.FieldINFO[0] = RingtoneEvent;
                        }
                        else
                        {
                            base.FieldINFO = null;
                        }
                    }
                    else
                    {
                        // Event 1 and index 0x0203 give {0x01, 0x02, 0x03}.
                        base.FieldINFO = new byte[3];
                        base.FieldINFO[0] = RingtoneEvent;
                        base.FieldINFO[1] = (byte)(RingtoneIndex >> 8);
                        base.FieldINFO[2] = (byte)(RingtoneIndex);
                    }


                    this.CalculateFCS();
                }
            }




            /// <summary>
            /// Ask variant for ringtones: FieldFC {0xF0,0x09} and a one-byte payload carrying
            /// RingtoneEvent.
            /// </summary>
            [ClassInterface(ClassInterfaceType.AutoDual)]
            [Guid("A9DB82C0-1D95-43bb-B876-9F74FD6684BA")]
            public class AskRingtoneInfo : RingtoneInfo, IMessage, IParse
            {
                public AskRingtoneInfo()
                {
                    FieldFT = 0x7E;
                    FieldFC = new byte[2] { 0xF0, 0x09 };
                    FieldPD = new byte[1] { 1 };

                    // Runs after FieldFT and FieldPD are set, so UpdateFieldINFO takes the
                    // one-byte branch.
                    InitAsk();
                }

                private AskRingtoneInfo(RingtoneInfo si)
                    : base(si)
                {
                }

                [DispId(60)]
                new public IMessage Clone()
                {
                    return new AskRingtoneInfo(this);
                }
                [DispId(61)]
                new public string ToString()
                {
                    return "AskRingtoneInfo";
                }
            }


            /// <summary>
            /// Response variant: FieldFT 0x7F and a length byte of 3, which matches the three-byte
            /// payload built by UpdateFieldINFO.
            /// </summary>
            [ClassInterface(ClassInterfaceType.AutoDual)]
            [Guid("2414F116-A756-4f57-9315-86D942D6EC24")]
            public class ResponseRingtoneInfo : RingtoneInfo, IMessage, IParse
            {
                public ResponseRingtoneInfo()
                {
                    FieldFT = 0x7F;
                    FieldFC = new byte[2] { 0xF0, 0x09 };
                    // The parameterless form leaves FieldINFO unset until received bytes are
                    // assigned.
                    FieldPD = new byte[1] { 3 };
                }
                public ResponseRingtoneInfo(byte RingtoneEvent, UInt16 RingtoneIndex)
                {
                    FieldFT = 0x7F;
                    FieldFC = new byte[2] { 0xF0, 0x09 };
                    FieldPD = new byte[1] { 3 };

                    Init(RingtoneEvent, RingtoneIndex);
                }


                private ResponseRingtoneInfo(RingtoneInfo si)
                    : base(si)
                {
                }

                [DispId(60)]
                new public IMessage Clone()
                {
                    // Packs the current event and index into a new frame rather than copying the
                    // bytes.
                    return new ResponseRingtoneInfo(RingtoneEvent, RingtoneIndex);
                }
                [DispId(61)]
                new public string ToString()
                {
                    return "ResponseRingtoneInfo";
                }
            }



            /// <summary>
            /// Execute variant: FieldFT 0x7D, with the same three-byte payload as the response.
            /// </summary>
            [ClassInterface(ClassInterfaceType.AutoDual)]
            [Guid("4E715640-08C9-4be3-BB32-5E204EEB49D9")]
            public class ExecuteRingtoneInfo : RingtoneInfo, IMessage, IParse
            {
                public ExecuteRingtoneInfo()
                {
                    FieldFT = 0x7D;
                    FieldFC = new byte[2] { 0xF0, 0x09 };
                    FieldPD = new byte[1] { 3 };
                }
                public ExecuteRingtoneInfo(byte RingtoneEvent, UInt16 RingtoneIndex)
                {
                    FieldFT = 0x7D;
                    FieldFC = new byte[2] { 0xF0, 0x09 };
                    FieldPD = new byte[1] { 3 };

                    Init(RingtoneEvent, RingtoneIndex);
                }


                private ExecuteRingtoneInfo(RingtoneInfo si)
                    : base(si)
                {
                }
                [DispId(60)]
                new public IMessage Clone()
                {
                    // Packs the current values into a new execute frame.
                    return new ExecuteRingtoneInfo(RingtoneEvent, RingtoneIndex);
                }
                [DispId(61)]
                new public string ToString()
                {
                    return "ExecuteRingtoneInfo";
                }
            }
            






            // ***********************************
            // ***********************************
            // ColorIconRGB
            // ***********************************
            // ***********************************
            [Guid("11138231-2126-4d65-8550-5B9BBF6B2FAE")]
            public class ColorIconRGB : Message, IMessage, IParse
            {

                /// <summary>
                /// Read from FieldINFO bytes 0 and 1, high byte first, and stored as a signed
                /// short. Values from 0x8000 up therefore read as negative.
                /// </summary>
                [DispId(40)]
                public short IconProgressiveIndex
                {
                    get;
                    internal set;
                }
                [DispId(41)]
                public byte WidthPixel
                {
                    get;
                    internal set;
                }
                [DispId(42)]
                public byte HeightPixel
                {
                    get;
                    internal set;
                }
                /// <summary>
                /// Only the response and execute subclasses fill this; the FieldINFO setter in this
                /// class leaves it untouched.
                /// </summary>
                [DispId(43)]
                public byte[] BitmapArray
                {
                    get;
                    internal set;
                }


                /// <summary>
                /// Needs at least four bytes, and then reads the index, the width and the height
                /// from the header. Shorter or null input only stores the bytes.
                /// </summary>
                [DispId(44)]
                public new byte[] FieldINFO
                {
                    get { return base.FieldINFO; }
                    set
                    {
                        base.FieldINFO = value;
                        if (value != null)
                        {
                            if (value.Length >= 4)
                            {
                                byte[] arr = { FieldINFO[1], FieldINFO[0] };
                                // Bytes {0xFF,0xFF} give 65535, and the cast to Int16 turns that
                                // into -1.
                                IconProgressiveIndex = (Int16)BitConverter.ToUInt16(arr, 0);
                                WidthPixel = FieldINFO[2];
                                HeightPixel = FieldINFO[3];
                            }
                        }
                    }
                }



                [DispId(45)]
                new public string ToString()
                {
                    return "ColorIconRGB";
                }


                /// <summary>
                /// Copies FieldPD and FieldINFO element by element into new arrays, so the copy
                /// does not share them with this instance. The other frame fields come from the
                /// parameterless constructor of the new instance.
                /// </summary>
                [DispId(46)]
                new public IMessage Clone()
                {
                    ColorIconRGB ms = new ColorIconRGB();

                    byte[] tmp = null;
                    if (FieldPD != null)
                    {
                        tmp = new byte[FieldPD.Length];
                        for (int i = 0; i < FieldPD.Length; i++) { tmp[i] = FieldPD[i]; }
                    }
                    // A null FieldPD stays null in the copy.
                    ms.FieldPD = tmp;



                    byte[] tmp2 = null;
                    if (FieldINFO != null)
                    {
                        tmp2 = new byte[FieldINFO.Length];
                        for (int i = 0; i < FieldINFO.Length; i++) { tmp2[i] = FieldINFO[i]; }
                    }
                    // Going through the setter parses the header fields again on the copy.
                    ms.FieldINFO = tmp2;



                    return ms;
                }
            }



            /// <summary>
            /// Ask variant for the normal icon: one-byte FieldFC {0x6C}, a zero length byte and no
            /// payload.
            /// </summary>
            [ClassInterface(ClassInterfaceType.AutoDual)]
            [Guid("7544D9EC-1BCF-4aed-A16B-87AA56809FAD")]
            public class AskColorIconRGB : ColorIconRGB, IMessage, IParse
            {
                public AskColorIconRGB()
                {
                    FieldFT = 0x7E;
                    FieldFC = new byte[1] { 0x6C };
                    // No InitAsk here, so FieldINFO stays unset on a new ask.
                    FieldPD = new byte[1] { 0 };

                }

                [DispId(50)]
                new public string ToString()
                {
                    return "AskColorIconRGB";
                }


                [DispId(51)]
                new public IMessage Clone()
                {
                    // The same byte-by-byte copy as the base Clone, but the new instance gets the
                    // ask constructor's FieldFT and FieldFC.
                    AskColorIconRGB ms = new AskColorIconRGB();

                    byte[] tmp = null;
                    if (FieldPD != null)
                    {
                        tmp = new byte[FieldPD.Length];
                        for (int i = 0; i < FieldPD.Length; i++) { tmp[i] = FieldPD[i]; }
                    }
                    ms.FieldPD = tmp;



                    byte[] tmp2 = null;
                    if (FieldINFO != null)
                    {
                        tmp2 = new byte[FieldINFO.Length];
                        for (int i = 0; i < FieldINFO.Length; i++) { tmp2[i] = FieldINFO[i]; }
                    }
                    ms.FieldINFO = tmp2;



                    return ms;
                }
            }



            /// <summary>
            /// Response variant: FieldFT 0x7F, and a three-byte FieldPD whose last two bytes hold
            /// the payload length.
            /// </summary>
            [Guid("A34E383F-12F0-46ab-887E-10D3339A05AF")]
            [ClassInterface(ClassInterfaceType.AutoDual)]
            public class ResponseColorIconRGB : ColorIconRGB, IMessage, IParse
            {
                public ResponseColorIconRGB()
                {
                    FieldFT = 0x7F;
                    FieldFC = new byte[1] { 0x6C };
                    // The length bytes stay zero until Init or Clone replaces FieldPD.
                    FieldPD = new byte[3] { 5, 0, 0 };
                }

                /// <summary>
                /// Chains to the parameterless constructor first, so FieldFT and FieldFC are set
                /// before Init packs the payload.
                /// </summary>
                public ResponseColorIconRGB(UInt16 iconProgressiveIndex, byte widthPixel, byte heightPixel, byte[] bitmapArray)
                    : this()
                {
                    this.Init((short)iconProgressiveIndex, widthPixel, heightPixel, ref bitmapArray);
                }


                /// <summary>
                /// Rebuilds FieldPD and FieldINFO and sets all four properties. The ref parameter
                /// is never reassigned, and BitmapArray keeps a reference to the caller's array. A
                /// null bitmap gives a payload that holds just the four header bytes.
                /// </summary>
                [DispId(50)]
                public void Init(short iconProgressiveIndex, byte widthPixel, byte heightPixel, ref byte[] bitmapArray)
                {
                    Int64 ln = 0;
                    if (bitmapArray != null) ln = bitmapArray.Length;
                    // The byte operands are widened to int before the multiply. A 16x16 icon gives
                    // 16*16*3+4 = 772, or 0x0304. The length comes from the dimensions and not
                    // from the bitmap, so it matches FieldINFO only when the bitmap holds exactly
                    // three bytes per pixel.
                    Int64 dataLen = widthPixel * heightPixel * 3 + 4;
                    // The length is written high byte first. For 772 FieldPD becomes {0x05, 0x03,
                    // 0x04}, and only the low 16 bits are kept when the value exceeds 65535.
                    FieldPD = new byte[3] { 0x05, (byte)(dataLen >> 8), (byte)dataLen };

                    // The payload is a four-byte header followed by the bitmap bytes as given.
                    byte[] arr = new byte[4 + ln];
                    arr[0] = (byte)(iconProgressiveIndex >> 8);
                    arr[1] = (byte)(iconProgressiveIndex);
                    arr[2] = (byte)(widthPixel);
                    arr[3] = (byte)(heightPixel);

                    // ln is zero for a null bitmap, so bitmapArray is never indexed in that case.
                    for (int i = 0; i < ln; i++)
                    {
                        arr[4 + i] = bitmapArray[i];
                    }
                    // Assigned through base, so the hiding setter does not parse these bytes
                    // again.
                    base.FieldINFO = arr;


                    IconProgressiveIndex = (short)iconProgressiveIndex;
                    WidthPixel = widthPixel;
                    HeightPixel = heightPixel;
                    // The properties are set directly here, because the setter parse above was
                    // skipped.
                    BitmapArray = bitmapArray;
                }


                /// <summary>
                /// Parses the four-byte header and also copies every byte after it into a new
                /// BitmapArray. Exactly four bytes give an empty bitmap, and fewer than four leave
                /// all properties unchanged.
                /// </summary>
                [DispId(51)]
                new public byte[] FieldINFO
                {
                    get { return base.FieldINFO; }
                    set
                    {
                        base.FieldINFO = value;
                        if (value != null)
                        {
                            if (value.Length >= 4)
                            {
                                byte[] arr = { FieldINFO[1], FieldINFO[0] };
                                IconProgressiveIndex = (Int16)BitConverter.ToUInt16(arr, 0);
                                WidthPixel = FieldINFO[2];
                                HeightPixel = FieldINFO[3];



                                // The array is sized from the byte count past the header, not from
                                // WidthPixel and HeightPixel.
                                BitmapArray = new byte[FieldINFO.Length - 4];

                                for (int i = 4; i < FieldINFO.Length; i++)
                                {
                                    BitmapArray[i - 4] = FieldINFO[i];
                                }
                            }
                        }
                    }
                }



                [DispId(52)]
                new public string ToString()
                {
                    return "ResponseColorIconRGB";
                }



                /// <summary>
                /// Copies FieldPD and FieldINFO into new arrays. The copied FieldPD replaces the
                /// {5,0,0} set by the constructor.
                /// </summary>
                [DispId(53)]
                new public IMessage Clone()
                {
                    ResponseColorIconRGB ms = new ResponseColorIconRGB();

                    byte[] tmp = null;
                    if (FieldPD != null)
                    {
                        tmp = new byte[FieldPD.Length];
                        for (int i = 0; i < FieldPD.Length; i++) { tmp[i] = FieldPD[i]; }
                    }
                    ms.FieldPD = tmp;



                    byte[] tmp2 = null;
                    if (FieldINFO != null)
                    {
                        tmp2 = new byte[FieldINFO.Length];
                        for (int i = 0; i < FieldINFO.Length; i++) { tmp2[i] = FieldINFO[i]; }
                    }
                    // Uses the response setter, so BitmapArray on the copy is a new array built
                    // from the copied bytes.
                    ms.FieldINFO = tmp2;



                    return ms;
                }
            }



            /// <summary>
            /// Execute variant for the normal icon: FieldFT 0x7D, with the same layout as the
            /// response.
            /// </summary>
            [ClassInterface(ClassInterfaceType.AutoDual)]
            [Guid("F5590B48-37DD-4877-B80F-CE56671F814D")]
            public class ExecuteColorIconRGB : ColorIconRGB, IMessage, IParse
            {
                public ExecuteColorIconRGB()
                {
                    FieldFT = 0x7D;
                    FieldFC = new byte[1] { 0x6C };
                    FieldPD = new byte[3] { 5, 0, 0 };
                }

                /// <summary>
                /// Chains to the parameterless constructor so the frame header is set before Init
                /// runs.
                /// </summary>
                public ExecuteColorIconRGB(UInt16 iconProgressiveIndex, byte widthPixel, byte heightPixel, byte[] bitmapArray)
                    : this()
                {
                    this.Init((short)iconProgressiveIndex, widthPixel, heightPixel, ref bitmapArray);
                }


                /// <summary>
                /// Packs the payload the same way as the response Init. FieldPD gets 0x05 followed
                /// by the length, and FieldINFO gets the header followed by the bitmap.
                /// </summary>
                [DispId(50)]
                public void Init(short iconProgressiveIndex, byte widthPixel, byte heightPixel, ref byte[] bitmapArray)
                {
                    Int64 ln = 0;
                    if (bitmapArray != null) ln = bitmapArray.Length;
                    // A 32x32 icon gives 32*32*3+4 = 3076, or 0x0C04.
                    Int64 dataLen = widthPixel * heightPixel * 3 + 4;
                    FieldPD = new byte[3] { 0x05, (byte)(dataLen >> 8), (byte)dataLen };

                    byte[] arr = new byte[4 + ln];
                    arr[0] = (byte)(iconProgressiveIndex >> 8);
                    arr[1] = (byte)(iconProgressiveIndex);
                    arr[2] = (byte)(widthPixel);
                    arr[3] = (byte)(heightPixel);

                    for (int i = 0; i < ln; i++)
                    {
                        arr[4 + i] = bitmapArray[i];
                    }
                    base.FieldINFO = arr;

                    IconProgressiveIndex = (short)iconProgressiveIndex;
                    WidthPixel = widthPixel;
                    HeightPixel = heightPixel;
                    BitmapArray = bitmapArray;
                }


                /// <summary>
                /// Parses the header and the trailing bitmap bytes in the same way as the response
                /// setter.
                /// </summary>
                [DispId(51)]
                new public byte[] FieldINFO
                {
                    get { return base.FieldINFO; }
                    set
                    {
                        base.FieldINFO = value;
                        if (value != null)
                        {
                            if (value.Length >= 4)
                            {
                                byte[] arr = { FieldINFO[1], FieldINFO[0] };
                                IconProgressiveIndex = (Int16)BitConverter.ToUInt16(arr, 0);
                                WidthPixel = FieldINFO[2];
                                HeightPixel = FieldINFO[3];



                                // With a ten-byte FieldINFO, bytes 4 to 9 become a six-byte
                                // BitmapArray.
                                BitmapArray = new byte[FieldINFO.Length - 4];

                                for (int i = 4; i < FieldINFO.Length; i++)
                                {
                                    BitmapArray[i - 4] = FieldINFO[i];
                                }
                            }
                        }
                    }
                }




                [DispId(52)]
                new public string ToString()
                {
                    return "ExecuteColorIconRGB";
                }
                [DispId(53)]
                new public IMessage Clone()
                {
                    // A new instance supplies FieldFT 0x7D and FieldFC. The copied FieldPD and
                    // FieldINFO then replace its defaults.
                    ExecuteColorIconRGB ms = new ExecuteColorIconRGB();

                    byte[] tmp = null;
                    if (FieldPD != null)
                    {
                        tmp = new byte[FieldPD.Length];
                        for (int i = 0; i < FieldPD.Length; i++) { tmp[i] = FieldPD[i]; }
                    }
                    ms.FieldPD = tmp;



                    byte[] tmp2 = null;
                    if (FieldINFO != null)
                    {
                        tmp2 = new byte[FieldINFO.Length];
                        for (int i = 0; i < FieldINFO.Length; i++) { tmp2[i] = FieldINFO[i]; }
                    }
                    // The setter parse also rebuilds BitmapArray for the copy.
                    ms.FieldINFO = tmp2;



                    return ms;
                }
            }





            // ***********************************
            // ***********************************
            // ColorIconRGBBig
            // ***********************************
            // ***********************************
            [Guid("F3006F2D-8D38-432b-BD23-8F1C0BD03ABF")]
            public class ColorIconRGBBig : Message, IMessage, IParse
            {
                /// <summary>
                /// Large-icon form: the width and height are 16 bits each, so the header grows to
                /// six bytes.
                /// </summary>
                [DispId(40)]
                public short IconProgressiveIndex
                {
                    get;
                    internal set;
                }
                [DispId(41)]
                public short WidthPixel
                {
                    get;
                    internal set;
                }
                [DispId(42)]
                public short HeightPixel
                {
                    get;
                    internal set;
                }
                [DispId(43)]
                public byte[] BitmapArray
                {
                    get;
                    internal set;
                }

                /// <summary>
                /// Needs at least six bytes. It then reads the index, the width and the height,
                /// each high byte first and cast to short, and copies the remaining bytes into
                /// BitmapArray. Shorter input only stores the raw bytes.
                /// </summary>
                [DispId(44)]
                public new byte[] FieldINFO
                {
                    get { return base.FieldINFO; }
                    set
                    {
                        base.FieldINFO = value;
                        if (value != null)
                        {
                            // Header bytes {0,1, 0x01,0x00, 0x00,0x40} give index 1, width 256 and
                            // height 64.
                            if (value.Length >= 6)
                            {
                                byte[] arr = { FieldINFO[1], FieldINFO[0] };
                                IconProgressiveIndex = (Int16)BitConverter.ToUInt16(arr, 0);

                                // The same two-byte array is reused for each value. Both slots are
                                // overwritten each time, so nothing carries over from the previous
                                // value.
                                arr[1] = FieldINFO[2];
                                arr[0] = FieldINFO[3];
                                WidthPixel = (Int16)BitConverter.ToUInt16(arr, 0);

                                arr[1] = FieldINFO[4];
                                arr[0] = FieldINFO[5];
                                HeightPixel = (Int16)BitConverter.ToUInt16(arr, 0);



                                // Exactly six bytes give an empty bitmap.
                                BitmapArray = new byte[FieldINFO.Length - 6];

                                for (int i = 6; i < FieldINFO.Length; i++)
                                {
                                    BitmapArray[i - 6] = FieldINFO[i];
                                }
                            }
                        }
                    }
                }


                [DispId(45)]
                new public string ToString()
                {
                    return "ColorIconRGBBig";
                }


                /// <summary>
                /// Copies FieldPD and FieldINFO into new arrays. The setter then parses the header
                /// and the bitmap again on the copy.
                /// </summary>
                [DispId(46)]
                new public IMessage Clone()
                {
                    ColorIconRGBBig ms = new ColorIconRGBBig();

                    byte[] tmp = null;
                    if (FieldPD != null)
                    {
                        tmp = new byte[FieldPD.Length];
                        for (int i = 0; i < FieldPD.Length; i++) { tmp[i] = FieldPD[i]; }
                    }
                    ms.FieldPD = tmp;



                    byte[] tmp2 = null;
                    if (FieldINFO != null)
                    {
                        tmp2 = new byte[FieldINFO.Length];
                        for (int i = 0; i < FieldINFO.Length; i++) { tmp2[i] = FieldINFO[i]; }
                    }
                    ms.FieldINFO = tmp2;



                    return ms;
                }
            }




            /// <summary>
            /// Ask variant for the large icon: one-byte FieldFC {0x70}, a zero length byte and no
            /// payload.
            /// </summary>
            [Guid("2090AEA9-BB60-4414-800C-EBDFEDC0D9DB")]
            [ClassInterface(ClassInterfaceType.AutoDual)]
            public class AskColorIconRGBBig : ColorIconRGBBig, IMessage, IParse
            {
                public AskColorIconRGBBig()
                {
                    FieldFT = 0x7E;
                    FieldFC = new byte[1] { 0x70 };
                    // FieldINFO is left unset, so the frame carries no payload.
                    FieldPD = new byte[1] { 0 };

                }



                [DispId(50)]
                new public string ToString()
                {
                    return "AskColorIconRGBBig";
                }


                [DispId(51)]
                new public IMessage Clone()
                {
                    // The same array-copying Clone as the base, keeping the ask's FieldFT and
                    // FieldFC from its constructor.
                    AskColorIconRGBBig ms = new AskColorIconRGBBig();

                    byte[] tmp = null;
                    if (FieldPD != null)
                    {
                        tmp = new byte[FieldPD.Length];
                        for (int i = 0; i < FieldPD.Length; i++) { tmp[i] = FieldPD[i]; }
                    }
                    ms.FieldPD = tmp;



                    byte[] tmp2 = null;
                    if (FieldINFO != null)
                    {
                        tmp2 = new byte[FieldINFO.Length];
                        for (int i = 0; i < FieldINFO.Length; i++) { tmp2[i] = FieldINFO[i]; }
                    }
                    ms.FieldINFO = tmp2;



                    return ms;
                }
            }
        }
    }
}
