// Stands in for the Pelsario device (intercom/panel) at the other end of the serial line, which is
// not to be had here. It speaks the link layer of Nit.Pelsario.Comm.Serial and keeps a configuration:
// an Execute frame is acknowledged and its PD and INFO kept under its FC, a page each (blocks, PD[0]
// with 0x10, are joined first); an Ask frame is answered with a Response frame of the page kept last
// under its FC whose INFO starts with the Ask's INFO (its index), or NACK when none is; a frame with a
// wrong FCS gets NACK.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Nit.Pelsario.Comm.Serial;

namespace PelsarioDevice
{
    public sealed class Device : IDisposable
    {
        private const byte EXECUTE = 0x7D;
        private const byte ASK = 0x7E;
        private const byte RESPONSE = 0x7F;

        private readonly SerialIO _link = new SerialIO();
        private readonly Dictionary<string, List<SerialIO.MessageDataStruct>> _kept = new Dictionary<string, List<SerialIO.MessageDataStruct>>();
        private readonly MemoryStream _blocks = new MemoryStream();

        /// <summary>Every frame received, in order.</summary>
        public List<SerialIO.MessageDataStruct> Received { get; } = new List<SerialIO.MessageDataStruct>();

        /// <summary>Answers on <paramref name="portPath"/> (the device's end of the line).</summary>
        public Device(string portPath)
        {
            _link.OnInternalDataReceived += Answer;
            if (!_link.OpenConnection(portPath, null))
                throw new IOException("Cannot open " + portPath);
        }

        /// <summary>The INFO of the page kept last under <paramref name="fc"/>, or null.</summary>
        public byte[] Kept(params byte[] fc)
        {
            lock (_kept)
            {
                SerialIO.MessageDataStruct? frame = Page(BitConverter.ToString(fc), null);
                return frame.HasValue ? frame.Value.fieldINFO : null;
            }
        }

        /// <summary>Keeps <paramref name="info"/> under <paramref name="fc"/> as an Execute frame would: what the device holds from the start.</summary>
        public void Keep(byte[] fc, byte[] pd, byte[] info)
        {
            lock (_kept)
            {
                Store(BitConverter.ToString(fc), new SerialIO.MessageDataStruct { fieldFT = EXECUTE, fieldFC = fc, fieldPD = pd, fieldINFO = info });
            }
        }

        private void Store(string fc, SerialIO.MessageDataStruct frame)
        {
            List<SerialIO.MessageDataStruct> pages;
            if (!_kept.TryGetValue(fc, out pages))
                _kept[fc] = pages = new List<SerialIO.MessageDataStruct>();
            pages.Add(frame);
        }

        /// <summary>The page kept last under <paramref name="fc"/> whose INFO starts with <paramref name="index"/> (any page when null), or null.</summary>
        private SerialIO.MessageDataStruct? Page(string fc, byte[] index)
        {
            List<SerialIO.MessageDataStruct> pages;
            if (_kept.TryGetValue(fc, out pages))
            {
                for (int i = pages.Count - 1; i >= 0; i--)
                {
                    byte[] info = pages[i].fieldINFO ?? new byte[0];
                    if (index == null || (info.Length >= index.Length && index.SequenceEqual(info.Take(index.Length))))
                        return pages[i];
                }
            }
            return null;
        }

        private void Answer(SerialIO.MessageDataStruct frame)
        {
            lock (_kept)
            {
                Received.Add(frame);
                string fc = BitConverter.ToString(frame.fieldFC);
                byte[] fcs = Fcs(frame);
                if (fcs[0] != frame.fieldFCS[0] || fcs[1] != frame.fieldFCS[1])
                    Send(EXECUTE, new byte[] { 0x00 }, new byte[] { 0x00 }, null);
                else if (frame.fieldFT == EXECUTE && frame.fieldFC[0] > 0x01)
                {
                    if ((frame.fieldPD[0] & 0x10) == 0)
                        Store(fc, frame);
                    else
                    {
                        _blocks.Write(frame.fieldINFO, 0, frame.fieldINFO.Length);
                        if (frame.fieldPD[1] == 0 && frame.fieldPD[2] == 0)
                        {
                            frame.fieldINFO = _blocks.ToArray();
                            frame.fieldPD = new byte[] { (byte)(frame.fieldPD[0] & 0x0F), (byte)(_blocks.Length >> 8), (byte)_blocks.Length };
                            Store(fc, frame);
                            _blocks.SetLength(0);
                        }
                    }
                    Send(EXECUTE, new byte[] { 0x01 }, new byte[] { 0x00 }, null);
                }
                else if (frame.fieldFT == ASK)
                {
                    SerialIO.MessageDataStruct? kept = Page(fc, frame.fieldINFO);
                    if (kept.HasValue)
                        Send(RESPONSE, kept.Value.fieldFC, kept.Value.fieldPD, kept.Value.fieldINFO);
                    else
                        Send(EXECUTE, new byte[] { 0x00 }, new byte[] { 0x00 }, null);
                }
            }
        }

        private void Send(byte ft, byte[] fc, byte[] pd, byte[] info)
        {
            SerialIO.MessageDataStruct frame = new SerialIO.MessageDataStruct { fieldFT = ft, fieldFC = fc, fieldPD = pd, fieldINFO = info };
            frame.fieldFCS = Fcs(frame);
            _link.Write(frame, false, false, false, false);
        }

        /// <summary>FCS over FC, PD and INFO: s1 starts at 1 and adds each byte, s2 adds s1.</summary>
        private static byte[] Fcs(SerialIO.MessageDataStruct frame)
        {
            byte s1 = 1, s2 = 0;
            foreach (byte[] field in new[] { frame.fieldFC, frame.fieldPD, frame.fieldINFO ?? new byte[0] })
            {
                foreach (byte b in field)
                {
                    s1 += b;
                    s2 += s1;
                }
            }
            return new byte[] { s1, s2 };
        }

        public void Dispose()
        {
            _link.CloseConnection();
        }

        /// <summary>Usage: PelsarioDevice &lt;port path&gt;; answers until it is stopped.</summary>
        public static void Main(string[] args)
        {
            new Device(args[0]);
            Console.WriteLine("Pelsario device stand-in on {0}", args[0]);
            System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
        }
    }
}
