#region Namespaces

using System;
using System.Runtime.InteropServices;

#endregion

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Response home page selection
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("C782EA75-C7BC-4167-AC31-AA75DB15F32B")]
    public class ResponseHomePageSelection : HomePageSelection, IMessage, IParse
    {
        /// <summary>
        /// Default constructor
        /// </summary>
        public ResponseHomePageSelection()
        {
            // Set frame type
            FieldFT = 0x7F;
            // Set frame code
            FieldFC = new byte[2] { 0xF0, 0x04 };
            // Set format
            FieldPD = new byte[] { 2 };
        }

        /// <summary>
        /// Full parameter constructor
        /// </summary>
        /// <param name="home_page"></param>
        public ResponseHomePageSelection(ushort home_page)
        {
            // Set frame type
            FieldFT = 0x7F;
            // Set frame code
            FieldFC = new byte[2] { 0xF0, 0x04 };
            // Set format
            FieldPD = new byte[] { 2 };

            Init(home_page);
        }

        /// <summary>
        /// Copy constructor
        /// </summary>
        /// <param name="hs"></param>
        private ResponseHomePageSelection(HomePageSelection hs)
            : base(hs)
        {
        }

        /// <summary>
        /// Clone object
        /// </summary>
        /// <returns></returns>
        [DispId(60)]
        public IMessage Clone()
        {
            return new ResponseHomePageSelection(HomePage);
        }

        /// <summary>
        /// Convert message to string
        /// </summary>
        /// <returns></returns>
        [DispId(61)]
        public new string ToString()
        {
            return "ResponseHomePageSelection";
        }
    }
}
