/*
 * Fills itself with one picture box that centres its image. SetImage and Dispose both pass
 * CallerId to BTUtil, one to load an image and the other to dispose images.
 */
using System.Drawing;
using System.Windows.Forms;
using CalraVia.Core.Utils;

namespace calravia.GUIMaster
{
    /// <summary>
    /// Main panel shown when there is no device to configure: the application's picture (appParams nothing/img).
    /// </summary>
    internal class NothingPanel : UserControl
    {
        /// <summary>
        /// Key shared by SetImage and Dispose, so both calls into BTUtil use the same caller id.
        /// </summary>
        private const string CallerId = "GUIMaster.NothingPanel";

        private readonly PictureBox _pictureBox = new PictureBox();

        internal NothingPanel()
        {
            _pictureBox.Dock = DockStyle.Fill;
            _pictureBox.SizeMode = PictureBoxSizeMode.CenterImage;
            Controls.Add(_pictureBox);
            Tag = "nothingPanel";
        }

        internal void SetImage(string imagePath)
        {
            Image image = BTUtil.SafeLoadImage(CallerId, imagePath);
            // When loading gives null, the image already shown stays in place.
            if (image != null)
            {
                _pictureBox.Image = image;
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                BTUtil.SafeDisposeImages(CallerId);
            }
            base.Dispose(disposing);
        }
    }
}
