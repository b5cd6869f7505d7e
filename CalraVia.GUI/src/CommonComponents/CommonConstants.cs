using System.Drawing;

namespace CalraVia.GUI.CommonComponents
{
    /// <summary>
    /// Constants shared by the graphic components
    /// </summary>
    public static class CommonConstants
    {
        private static readonly Font _graphicsComponentsFont = new Font(FontFamily.GenericSansSerif, 8.25f);

        /// <summary>
        /// Font of grids and property grids
        /// </summary>
        public static Font GraphicsComponentsFont
        {
            get { return _graphicsComponentsFont; }
        }
    }
}
