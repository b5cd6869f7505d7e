// Stand-in for the SecurityAccessThermoProject COM driver (MC3062xDRV, a closed driver of the
// maker's security/access/thermo units): the members SecurityAccessThermoProvider calls. It
// drives the unit's M16C/62 flash boot loader in standard serial I/O mode over its MSComm port:
// 16 zero bytes and B0 (9600 baud, echoed), F5 + address DF FF 0F + 7 ID bytes then status 70,
// B3 (57600 baud, echoed), then per 256-byte page 41 + address (middle, high) + data, each
// checked with status 70 (ready bit 7, no erase/program error bits 4-5). The data comes from a
// Motorola S-record (.MOT) file.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using MSCommLib;

namespace SecurityAccessThermoProject
{
    public enum enuMsgId
    {
        enuMsgId_0 = 0,
        enuMsgId_1 = 1,
        enuMsgId_2 = 2,
        enuMsgId_3 = 3
    }

    public delegate void __MC3062xDRV_NotifyEventHandler(ref enuMsgId MsgId, ref int Value, ref int MaxValue);

    public delegate void __MC3062xDRV_OnInsLogEventHandler(string msg);

    public class MC3062xDRVClass
    {
        public event __MC3062xDRV_NotifyEventHandler Notify;

        public event __MC3062xDRV_OnInsLogEventHandler OnInsLog;

        public MSCommClass Comm { get; set; }

        public void MyTest()
        {
            Log("MC3062xDRV ready");
        }

        public bool OpenPort(ref int com)
        {
            try
            {
                Comm.CommPort = (short)com;
                Comm.InputMode = InputModeConstants.comInputModeBinary;
                Comm.Settings = "9600,N,8,1";
                Comm.PortOpen = true;
                return true;
            }
            catch (Exception ex)
            {
                Log("OpenPort: " + ex.Message);
                return false;
            }
        }

        public void ClosePort()
        {
            if (Comm != null && Comm.PortOpen)
                Comm.PortOpen = false;
        }

        public bool InitComm()
        {
            Send(new byte[16]);
            Thread.Sleep(50);
            return Exchange(0xB0) == 0xB0;
        }

        public bool IdCheck(ref Array id)
        {
            var frame = new List<byte> { 0xF5, 0xDF, 0xFF, 0x0F, 7 };
            frame.AddRange(id.Cast<object>().Select(Convert.ToByte));
            Send(frame.ToArray());
            byte[] status = Status();
            return status != null && (status[1] & 0x0C) == 0x0C;
        }

        public bool Set57600()
        {
            if (Exchange(0xB3) != 0xB3)
                return false;
            Comm.PortOpen = false;
            Comm.Settings = "57600,N,8,1";
            Comm.PortOpen = true;
            return true;
        }

        public bool DWNFRW(ref string motPath)
        {
            SortedDictionary<int, byte[]> pages = M16CBoot.MotFile.ReadPages(motPath);
            int done = 0, max = pages.Count;
            foreach (KeyValuePair<int, byte[]> page in pages)
            {
                var frame = new List<byte> { 0x41, (byte)(page.Key >> 8), (byte)(page.Key >> 16) };
                frame.AddRange(page.Value);
                Send(frame.ToArray());
                byte[] status = Status();
                if (status == null || (status[0] & 0x80) == 0 || (status[0] & 0x30) != 0)
                {
                    Log("Page " + page.Key.ToString("X6") + " not written");
                    return false;
                }
                done++;
                enuMsgId id = enuMsgId.enuMsgId_1;
                if (Notify != null)
                    Notify(ref id, ref done, ref max);
            }
            return true;
        }

        private void Send(byte[] data)
        {
            Comm.Output = data;
        }

        private int Exchange(byte command)
        {
            Send(new[] { command });
            byte[] answer = Receive(1);
            return answer == null ? -1 : answer[0];
        }

        private byte[] Status()
        {
            Send(new byte[] { 0x70 });
            return Receive(2);
        }

        private byte[] Receive(int count)
        {
            var received = new List<byte>();
            Stopwatch watch = Stopwatch.StartNew();
            while (received.Count < count && watch.ElapsedMilliseconds < 2000)
            {
                if (Comm.InBufferCount > 0)
                    received.AddRange((byte[])Comm.Input);
                else
                    Thread.Sleep(5);
            }
            return received.Count < count ? null : received.Take(count).ToArray();
        }

        private void Log(string msg)
        {
            if (OnInsLog != null)
                OnInsLog(msg);
        }
    }
}
