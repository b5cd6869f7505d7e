/*
 * A Message subclass used as the base of sfColorIconYCbCr422Big. IsValid always answers false and
 * Clone(pd) always returns null, while FTFC builds a string from FT and FC.
 */
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Passivo, contiene un array di byteArray. 
    /// </summary>
    [Guid("9D3AC547-41FF-4efa-B59C-E3988AE5FBDC")]
    public class MessageSoft : Message, IMessageSoft, IMessage, IParse
    {
        public MessageSoft()
        {
        }

        [DispId(45)]
        public new string ToString()
        {
            return "MessageSoft";
        }

        [DispId(46)]
        public bool IsValid(byte[] pd)
        {
            return false;
        }

        [DispId(47)]
        public IMessage Clone(byte[] pd)
        {
            return null;
        }

        [DispId(48)]
        public string FTFC()
        {
            // The numbers are joined in decimal without separators: FT 125 and FC {0x71} give
            // "125113".
            string result = FieldFT.ToString();
            for (int cnt = 0; cnt < FieldFC.Length; cnt++)
                result += FieldFC[cnt].ToString();
            return result;
        }
    }
}
