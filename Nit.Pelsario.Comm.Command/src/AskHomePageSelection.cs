#region Namespaces

using System;
using System.Runtime.InteropServices;

#endregion

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Ask home page selection
    /// </summary>
    [Guid("01CB7167-F748-486e-B55D-019AE4D6472C")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class AskHomePageSelection : HomePageSelection, IMessage, IParse
    {
        /// <summary>
        /// Default constructor
        /// </summary>
        public AskHomePageSelection()
        {
            // Set type
            FieldFT = 0x7E;
            // Set code
            FieldFC = new byte[2] { 0xF0, 0x04 };
            // Set format
            FieldPD = new byte[1];
        }

        /// <summary>
        /// Clone object
        /// </summary>
        /// <returns></returns>
        [DispId(60)]
        public IMessage Clone()
        {
            return new AskHomePageSelection();
        }

        /// <summary>
        /// Convert message to string
        /// </summary>
        /// <returns></returns>
        [DispId(61)]
        public new string ToString()
        {
            return "AskHomePageSelection";
        }
    }
}
