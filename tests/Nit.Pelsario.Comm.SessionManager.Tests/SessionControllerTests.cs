/*
 * Runs a session built from XML on a simulated device over a pseudo-terminal pair. Each test gets
 * its own PtyPair: the Device listens on the peer end and the Core opens the program's end, and
 * both must be ready before a session runs. Dispose closes the Core first, then the device, then
 * the line. The test sends one ExecuteTime frame and expects an ExecuteAck. It then checks that
 * the device kept the frame's INFO bytes under function code 0x66.
 */
using System;
using System.Threading.Tasks;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.SessionManager;
using PelsarioDevice;
using TestSupport;
using Xunit;

namespace Nit.Pelsario.Comm.SessionManager.Tests
{
    public class SessionControllerTests : IDisposable
    {
        /// <summary>
        /// "COM7" is only the link name inside the pair's private temp folder, not a real port.
        /// </summary>
        private readonly PtyPair _line = new PtyPair("COM7");
        private readonly Device _device;
        private readonly Core.Core _core = CoreFactory.GetCore();

        public SessionControllerTests()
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
        public void SessionFromXmlRunsOnTheDevice()
        {
            // The session lists frame id 1 to send and answer id 2 to expect; those ids tie it to
            // the entries under frames and answers.
            const string xml = @"<download>
  <session name=""SetTime""><frame direction=""OUT"">1</frame><answer direction=""IN"">2</answer></session>
  <frames><frame name=""ExecuteTime""><id>1</id><ft>7D</ft><fc>66</fc><pd val=""04"">0A1E0F01</pd></frame></frames>
  <answers><answer name=""ExecuteAck""><id>2</id><ft>7D</ft><fc>01</fc><pd val=""00""/></answer></answers>
</download>";
            SessionController controller = new SessionController();
            Session session = controller.CreateSessionFromXml(xml);
            TaskCompletionSource<Session> result = new TaskCompletionSource<Session>();
            // TrySet means only the first outcome counts, whether result or error, and later
            // callbacks are ignored.
            controller.OnSessionResult += s => result.TrySetResult(s);
            controller.OnSessionError += e => result.TrySetException(new Exception(e.ToString()));

            controller.Execute(session);

            // A five-second bound keeps a device that never answers from hanging the test.
            Assert.True(result.Task.Wait(5000));
            Assert.Equal("SetTime", result.Task.Result.Name);
            Assert.True(result.Task.Result.ExecuteOk);
            // The INFO hex 0A1E0F01 from the XML must arrive unchanged at the device.
            Assert.Equal(new byte[] { 10, 30, 15, 1 }, _device.Kept(0x66));
        }
    }
}
