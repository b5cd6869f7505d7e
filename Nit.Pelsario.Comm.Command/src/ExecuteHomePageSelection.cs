#region Namespaces

using System;
using System.Runtime.InteropServices;

#endregion

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Execute home page selection
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("980A6F69-9452-421c-997C-BF6317F97EDB")]
    public class ExecuteHomePageSelection : HomePageSelection, IMessage, IParse
    {
        /// <summary>
        /// Default constructor
        /// </summary>
        public ExecuteHomePageSelection()
        {
            // Set frame type
            FieldFT = 0x7D;
            // Set frame code
            FieldFC = new byte[2] { 0xF0, 0x04 };
            // Set format
            FieldPD = new byte[] { 2 };
        }

        /// <summary>
        /// Full parameter constructor
        /// </summary>
        /// <param name="home_page"></param>
        public ExecuteHomePageSelection(ushort home_page)
        {
            // Set frame type
            FieldFT = 0x7D;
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
        private ExecuteHomePageSelection(HomePageSelection hs)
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
            return new ExecuteHomePageSelection(HomePage);
        }

        /// <summary>
        /// Convert message to string
        /// </summary>
        /// <returns></returns>
        [DispId(61)]
        public new string ToString()
        {
            return "ExecuteHomePageSelection";
        }
    }
}
