using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.CommandManager;
using Xunit;

namespace Nit.Pelsario.Comm.CommandManager.Tests
{
    public class CommandControllerTests
    {
        /// <summary>As Core does with a received frame: the header picks the type, INFO is set through IMessage.</summary>
        [Fact]
        public void ReceivedFrameBecomesItsTypedMessage()
        {
            IMessage message = CommandController.TryParse(0x7F, new byte[] { 0x66 }, new byte[] { 0x04 });
            message.FieldINFO = new byte[] { 10, 30, 15, 1 };

            ResponseTime time = Assert.IsType<ResponseTime>(message);
            Assert.Equal("ResponseTime", message.ToString());
            Assert.Equal(new byte[] { 10, 30, 15, 1 }, new[] { time.Hours, time.Minutes, time.Seconds, time.TimeZone });
        }

        /// <summary>Core and the sessions tell ACK and NACK by the name given through IMessage.</summary>
        [Theory]
        [InlineData(0x01, 0x00, "ExecuteAck")]
        [InlineData(0x01, 0x01, "ExecuteAckCont")]
        [InlineData(0x00, 0x00, "ExecuteNack")]
        public void AckAndNackAreRecognised(byte fc, byte pd, string name)
        {
            IMessage message = CommandController.TryParse(0x7D, new byte[] { fc }, new byte[] { pd });

            Assert.Equal(name, message.ToString());
        }

        /// <summary>Core keeps a clone of each message it sends: the clone must give the same frame.</summary>
        [Fact]
        public void LanguageCloneGivesTheSameFrame()
        {
            IMessage message = new Language { FieldFT = 0x7D, FieldFC = new byte[] { 0x61 }, FieldPD = new byte[] { 1 }, FieldINFO = new byte[] { 3 } };

            Assert.Equal(message.ToByteArray(), message.Clone().ToByteArray());
        }
    }
}
