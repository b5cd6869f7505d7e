/*
 * Gives tests a serial line with no hardware. The constructor starts socat, which joins two
 * pseudo-terminals, then polls until their links appear in a private temp folder. The static
 * helpers open either end as a port and read from it until a terminator byte. Dispose stops socat
 * and removes the folder, ignoring any failure while doing so.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Ports;
using System.Threading;

namespace TestSupport
{
    /// <summary>
    /// A serial line for tests: socat joins two pseudo-terminals, linked as <c>Folder/PortName</c>
    /// (the program's side) and <c>Folder/PortName.peer</c> (the device's side). Mono opens them
    /// when the test runs with stubs/ptyshim/libptyshim.so in LD_PRELOAD.
    /// </summary>
    public sealed class PtyPair : IDisposable
    {
        private readonly Process _socat;

        public string Folder { get; }
        public string PortName { get; }
        public string PortPath => Path.Combine(Folder, PortName);
        public string PeerPath => PortPath + ".peer";

        public PtyPair(string portName)
        {
            PortName = portName;
            // A unique folder per instance lets several pairs use the same port name, such as
            // "COM7", without clashing.
            Folder = Path.Combine(Path.GetTempPath(), "pty-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Folder);
            // raw,echo=0 passes bytes through unchanged and echoes nothing back to the sender.
            _socat = Process.Start(new ProcessStartInfo("socat",
                $"pty,link={PortPath},raw,echo=0 pty,link={PeerPath},raw,echo=0")
            { UseShellExecute = false });
            // Polls up to 100 times at 50 ms, about five seconds, for both links to exist.
            for (int i = 0; i < 100 && !(File.Exists(PortPath) && File.Exists(PeerPath)); i++)
            {
                Thread.Sleep(50);
            }
            if (!File.Exists(PeerPath))
            {
                throw new InvalidOperationException("socat did not make the pseudo-terminals");
            }
        }

        /// <summary>Opens one end as a 8N1 port with no handshake.</summary>
        public static SerialPort Open(string path, int baudRate = 9600)
        {
            // The 5-second ReadTimeout applies to blocking reads on the returned port.
            var port = new SerialPort(path, baudRate, Parity.None, 8, StopBits.One) { ReadTimeout = 5000 };
            port.Open();
            return port;
        }

        /// <summary>Reads until <paramref name="last"/> arrives or the timeout runs out.</summary>
        public static byte[] ReadUntil(SerialPort port, byte last, int timeoutMs = 5000)
        {
            var buffer = new MemoryStream();
            var watch = Stopwatch.StartNew();
            // Polls BytesToRead and sleeps 5 ms while nothing is waiting. The result includes the
            // terminator. For example, input 01 02 03 04 with last 03 returns 01 02 03 and leaves
            // 04 unread. On timeout it returns whatever arrived.
            while (watch.ElapsedMilliseconds < timeoutMs)
            {
                if (port.BytesToRead > 0)
                {
                    int b = port.ReadByte();
                    buffer.WriteByte((byte)b);
                    if (b == last)
                    {
                        break;
                    }
                }
                else
                {
                    Thread.Sleep(5);
                }
            }
            return buffer.ToArray();
        }

        public void Dispose()
        {
            // Failures while stopping socat or deleting the folder are swallowed, so Dispose never
            // throws.
            try
            {
                if (!_socat.HasExited)
                {
                    _socat.Kill();
                }
                // Waits for socat to exit before the folder holding its links is deleted.
                _socat.WaitForExit(2000);
                Directory.Delete(Folder, true);
            }
            catch (Exception)
            {
            }
        }
    }
}
