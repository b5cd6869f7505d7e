/*
 * Drives Downloader to write one session, built from IconXml, to a simulated device with a chosen
 * buffer size. Each test opens its own pseudo-terminal pair, device and Core. Run attaches state
 * and error handlers that put their names on a concurrent queue and set _completed on Completed,
 * then runs the download and waits. One test checks that the frame payload is split so every frame
 * fits the buffer and that the device reassembles all 38 INFO bytes. The other checks how a
 * negative buffer size is reported.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.SessionManager;
using Nit.Pelsario.DownloadLib;
using PelsarioDevice;
using TestSupport;
using Xunit;

namespace Nit.Pelsario.DownloadLib.Tests
{
    public class DownloaderTests : IDisposable
    {
        /// <summary>A 38-byte data page: index 1, width 4, height 8, 32 pixels.</summary>
        private const string IconInfo = "000100040008000102030405060708090A0B0C0D0E0F101112131415161718191A1B1C1D1E1F";
        private const string IconXml = @"<download>
  <session name=""Icon""><frame direction=""OUT"">1</frame></session>
  <frames><frame name=""ExecuteGrayIconBig""><id>1</id><ft>7D</ft><fc>6F</fc><pd val=""050026"">" + IconInfo + @"</pd></frame></frames>
</download>";

        private readonly PtyPair _line = new PtyPair("COM7");
        private readonly Device _device;
        /// <summary>
        /// Not readonly, because Downloader.Execute takes the Core by ref.
        /// </summary>
        private Core _core = CoreFactory.GetCore();
        /// <summary>
        /// A concurrent queue, because download callbacks are raised off the test thread.
        /// </summary>
        private readonly ConcurrentQueue<string> _events = new ConcurrentQueue<string>();
        private readonly ManualResetEventSlim _completed = new ManualResetEventSlim();

        public DownloaderTests()
        {
            _device = new Device(_line.PeerPath);
            Assert.True(_core.Open(_line.PortPath, false));
        }

        public void Dispose()
        {
            _core.Close();
            _device.Dispose();
            _line.Dispose();
        }

        private void Run(int bufferSize)
        {
            // A new session is built for every run, so no state carries over between tests.
            Session session = new SessionController().CreateSessionFromXml(IconXml);
            Downloader downloader = new Downloader(new[] { session }, bufferSize);
            downloader.OnDownloadState += (state, info, msg) =>
            {
                _events.Enqueue(state.ToString());
                if (state == Downloader.DownloadState.Completed)
                    _completed.Set();
            };
            downloader.OnDownloadError += (error, info, msg, exMsg) => _events.Enqueue(error.ToString());

            // The call returns before the download ends; completion is signalled through
            // OnDownloadState.
            downloader.Execute(ref _core);

            Assert.True(_completed.Wait(10000));
            // The short pause gives the device and any remaining handlers time before the
            // assertions read their state.
            Thread.Sleep(200);
        }

        [Fact]
        public void SessionIsWrittenInBlocksOfTheBufferSize()
        {
            Run(20);

            // Sorted alphabetically, so only which states occurred is checked, not their order.
            Assert.Equal(new[] { "Completed", "SessionCompleted", "SessionStarted", "Started" }, _events.OrderBy(e => e));
            Assert.Equal(4, _device.Received.Count(frame => frame.fieldFC[0] == 0x6F));
            // Every received frame's PD, INFO and 4 more bytes must fit the 20-byte buffer.
            Assert.All(_device.Received, frame => Assert.True(frame.fieldPD.Length + frame.fieldINFO.Length + 4 <= 20));
            // The expected bytes are IconInfo parsed two hex digits at a time, 38 in all, matching
            // what the device keeps under 0x6F.
            Assert.Equal(Enumerable.Range(0, 38).Select(i => Convert.ToByte(IconInfo.Substring(2 * i, 2), 16)), _device.Kept(0x6F));
        }

        [Fact]
        public void NegativeBufferSizeIsReportedAndIgnored()
        {
            // A buffer size of -1 is reported as FormatError, yet the session still completes and
            // the device receives a single frame.
            Run(-1);

            Assert.Contains("FormatError", _events);
            Assert.Contains("SessionCompleted", _events);
            Assert.Equal(1, _device.Received.Count);
        }
    }
}
