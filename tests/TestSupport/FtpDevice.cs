using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;

namespace TestSupport
{
    /// <summary>
    /// The BTESU device stand-in (stubs/BTESUDevice/btesu_device.py, copied beside the tests) on a free port of this
    /// machine, serving a folder to the users given ("user:password ..."); stopped on Dispose.
    /// </summary>
    public sealed class FtpDevice : IDisposable
    {
        private readonly Process _python;

        public int Port { get; }

        public FtpDevice(string folder, string users)
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            string script = Path.Combine(Path.GetDirectoryName(typeof(FtpDevice).Assembly.Location), "btesu_device.py");
            _python = Process.Start(new ProcessStartInfo("/usr/bin/python3", $"{script} {Port} {folder} {users}")
            { UseShellExecute = false, RedirectStandardOutput = true });
            if (_python.StandardOutput.ReadLine() != "ready")
            {
                throw new InvalidOperationException("the device stand-in did not start");
            }
        }

        public void Dispose()
        {
            if (!_python.HasExited)
            {
                _python.Kill();
            }
        }
    }
}
