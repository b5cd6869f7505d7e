#region Namespaces

using System;
using System.Runtime.InteropServices;

#endregion

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Home page selection
    /// </summary>
    [Guid("5CD4DA0B-A6E7-4c8f-9C8D-CEC436ACBB91")]
    public class HomePageSelection : Message, IMessage, IParse
    {
        /// <summary>
        /// INFO
        /// </summary>
        [DispId(49)]
        public new byte[] FieldINFO
        {
            get => base.FieldINFO;
            set
            {
                base.FieldINFO = value;

                if ((value != null) && (value.Length >= 2))
                {
                    // Set home page
                    HomePage = BitConverter.ToUInt16(new byte[] { value[1], value[0] }, 0);
                }
            }
        }

        /// <summary>
        /// Home page
        /// </summary>
        [DispId(40)]
        public ushort HomePage;

        /// <summary>
        /// Default constructor
        /// </summary>
        public HomePageSelection()
        {
        }

        /// <summary>
        /// Copy constructor
        /// </summary>
        /// <param name="hs"></param>
        protected HomePageSelection(HomePageSelection hs)
        {
            FieldFT = hs.FieldFT;
            FieldFC = hs.FieldFC;
            FieldPD = hs.FieldPD;
            FieldINFO = hs.FieldINFO;
            FieldFCS = hs.FieldFCS;
        }

        /// <summary>
        /// Initialize message with given fields
        /// </summary>
        /// <param name="home_page"></param>
        [DispId(50)]
        public void Init(ushort home_page)
        {
            HomePage = home_page;
            UpdateFieldINFO();
        }

        /// <summary>
        /// Initialize message with known parameters. Only inteded to inquire.
        /// </summary>
        [DispId(51)]
        public void InitAsk()
        {
            UpdateFieldINFO();
        }

        /// <summary>
        /// Clone message
        /// </summary>
        /// <returns></returns>
        [DispId(53)]
        public IMessage Clone()
        {
            return new HomePageSelection(this);
        }

        /// <summary>
        /// Convert message to string
        /// </summary>
        /// <returns></returns>
        [DispId(54)]
        public new string ToString()
        {
            return "HomePageSelection";
        }

        /// <summary>
        /// Updates the fileld
        /// </summary>
        protected void UpdateFieldINFO()
        {
            if (FieldFT == 0x7E)
            {
                base.FieldINFO = null;
            }
            else
            {
                byte[] bytes = new byte[2];

                bytes[0] = (byte)(HomePage >> 8);
                bytes[1] = (byte)(HomePage);

                base.FieldINFO = bytes;
            }
            CalculateFCS();
        }
    }
}
