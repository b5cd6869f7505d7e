// Stand-in for the AccessProject COM driver (MC3062xDRV, a closed driver of the maker's
// access-control units): the members AccessProvider calls. Like the SecurityAccessThermoProject
// stand-in it drives the unit's M16C/62 flash boot loader in standard serial I/O mode over its
// CommStudio port (16 zero bytes and B0, F5 ID check and status 70, B3 for 57600 baud, 41 page
// writes each checked with status 70) from Motorola S-record (.MOT) files. The unit's own
// after-update commands (addresses, Vigik validation, version read-out) are not described
// anywhere in the tree: UpdADDCentrale and ValidateNewVerVigik succeed without a word to the unit,
// and GetVersionCentrValues gives empty values.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using CommStudio;

namespace AccessProject
{
    public enum enuMsgId
    {
        AFK_MsgInfo = 0,
        AFK_MsgProgress = 1,
        AFK_MsgWarning = 2
    }

    public delegate void __MC3062xDRV_NotifyEventHandler(ref enuMsgId MsgId, ref int Value, ref int MaxValue);

    public delegate void __MC3062xDRV_OnInsLogEventHandler(string msg);

    public class MC3062xDRVClass
    {
        private string _fileRES;

        public event __MC3062xDRV_NotifyEventHandler Notify;

        public event __MC3062xDRV_OnInsLogEventHandler OnInsLog;

        public SaxCommClass COMM { get; set; }

        /// <summary>The folder the driver works in after the update.</summary>
        public string NextDirToChange { get; set; }

        public bool OpenPortWithRTSEnable(ref int com)
        {
            return Open(com, true);
        }

        public bool OpenPort(ref int com)
        {
            return Open(com, false);
        }

        private bool Open(int com, bool rts)
        {
            try
            {
                COMM.PortOpen = false;
                COMM.PortName = "COM" + com;
                COMM.BaudRate = 9600;
                COMM.RTSEnable = rts;
                COMM.PortOpen = true;
                return true;
            }
            catch (System.Exception ex)
            {
                Log("OpenPort: " + ex.Message);
                return false;
            }
        }

        public void ClosePort()
        {
            if (COMM != null && COMM.PortOpen)
                COMM.PortOpen = false;
        }

        /// <summary>An iCommpass pack: the application file is written, the resource file with it.</summary>
        public bool GetFileType(ref string mot, ref string destDir, ref string fileRES, ref string fileAPP, ref string err)
        {
            if (!File.Exists(fileAPP) || !File.Exists(fileRES))
            {
                err = "The service pack in " + destDir + " lacks its resource or application file";
                return false;
            }
            mot = fileAPP;
            _fileRES = fileRES;
            return true;
        }

        public bool InitComm()
        {
            COMM.Write(new byte[16]);
            Thread.Sleep(50);
            return Exchange(0xB0) == 0xB0;
        }

        public bool IdCheck(ref int value)
        {
            var frame = new List<byte> { 0xF5, 0xDF, 0xFF, 0x0F, 7 };
            frame.AddRange(Enumerable.Repeat((byte)value, 7));
            COMM.Write(frame.ToArray());
            byte[] status = Status();
            return status != null && (status[1] & 0x0C) == 0x0C;
        }

        public bool Set57600()
        {
            if (Exchange(0xB3) != 0xB3)
                return false;
            COMM.PortOpen = false;
            COMM.BaudRate = 57600;
            COMM.PortOpen = true;
            return true;
        }

        public bool DWNFRW(ref string mot, ref int typeFile, ref bool twoFile, ref bool updateRES)
        {
            if (twoFile && updateRES && _fileRES != null && !Write(_fileRES))
                return false;
            return Write(mot);
        }

        public bool UpdADDCentrale(ref int com, ref string err)
        {
            return true;
        }

        public bool ValidateNewVerVigik(ref int com, ref string err)
        {
            return true;
        }

        public void GetVersionCentrValues(ref string fw, ref string hw, ref string pic, ref string vigik)
        {
            fw = hw = pic = vigik = string.Empty;
        }

        private bool Write(string motPath)
        {
            SortedDictionary<int, byte[]> pages = M16CBoot.MotFile.ReadPages(motPath);
            int done = 0, max = pages.Count;
            foreach (KeyValuePair<int, byte[]> page in pages)
            {
                var frame = new List<byte> { 0x41, (byte)(page.Key >> 8), (byte)(page.Key >> 16) };
                frame.AddRange(page.Value);
                COMM.Write(frame.ToArray());
                byte[] status = Status();
                if (status == null || (status[0] & 0x80) == 0 || (status[0] & 0x30) != 0)
                {
                    Log("Page " + page.Key.ToString("X6") + " not written");
                    return false;
                }
                done++;
                enuMsgId id = enuMsgId.AFK_MsgProgress;
                if (Notify != null)
                    Notify(ref id, ref done, ref max);
            }
            return true;
        }

        private int Exchange(byte command)
        {
            COMM.Write(new[] { command });
            return COMM.ReadByte();
        }

        private byte[] Status()
        {
            COMM.Write(new byte[] { 0x70 });
            int first = COMM.ReadByte();
            int second = COMM.ReadByte();
            return first < 0 || second < 0 ? null : new[] { (byte)first, (byte)second };
        }

        private void Log(string msg)
        {
            if (OnInsLog != null)
                OnInsLog(msg);
        }
    }
}
