/*
 * Checks that Uploader reads back a value the device holds. The test first writes a time with a
 * SessionController session and waits for ExecuteOk. That write must finish before the upload
 * starts, because the upload asks for the time and expects a ResponseTime carrying the same four
 * bytes. The constructor opens the pseudo-terminal pair, the simulated device and the Core;
 * Dispose closes them in reverse.
 */
using System;
using System.Threading.Tasks;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.SessionManager;
using Nit.Pelsario.UploadLib;
using PelsarioDevice;
using TestSupport;
using Xunit;

namespace Nit.Pelsario.UploadLib.Tests
{
    public class UploaderTests : IDisposable
    {
        private readonly PtyPair _line = new PtyPair("COM7");
        private readonly Device _device;
        /// <summary>
        /// Not readonly, because Uploader's constructor takes the Core by ref.
        /// </summary>
        private Core _core = CoreFactory.GetCore();

        public UploaderTests()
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

        [Fact]
        public void SectionIsReadBackFromTheDevice()
        {
            TaskCompletionSource<bool> written = new TaskCompletionSource<bool>();
            SessionController controller = new SessionController();
            Session download = controller.CreateSession("SetTime");
            // ExecuteTime(10, 30, 15, 1) stores the values that the upload must later return.
            download.AddCommand(new ExecuteTime(10, 30, 15, 1), SessionItem.DirectionType.Write);
            controller.OnSessionResult += s => written.TrySetResult(s.ExecuteOk);
            controller.Execute(download);
            // Both the wait and the session's ExecuteOk must succeed before reading back.
            Assert.True(written.Task.Wait(5000) && written.Task.Result);

            TaskCompletionSource<Session> uploaded = new TaskCompletionSource<Session>();
            Uploader uploader = new Uploader(new byte[] { 0x01 }, ref _core);
            // Error None resolves the task with the responses; any other error fails it with the
            // error and its additional text.
            uploader.OnUploadResult += (error, additional, responses) =>
            {
                if (error == Uploader.UploadError.None)
                    uploaded.TrySetResult(responses);
                else
                    uploaded.TrySetException(new Exception(error + ": " + additional));
            };
            // Queues one punctual AskTime request whose answer is a ResponseTime.
            uploader.AddUploadCommand("AskTime", null, "ResponseTime", Uploader.UploadPolitic.UploadPunctual);

            uploader.Execute();

            Assert.True(uploaded.Task.Wait(5000));
            // The returned session must hold exactly one item, whose message is the parsed
            // ResponseTime.
            SessionItem item = Assert.Single(new SessionHelper().GetSessionItem(uploaded.Task.Result));
            ResponseTime time = Assert.IsType<ResponseTime>(item.Message);
            Assert.Equal(new byte[] { 10, 30, 15, 1 }, new[] { time.Hours, time.Minutes, time.Seconds, time.TimeZone });
        }
    }
}
