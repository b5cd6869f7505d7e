/*
 * Shared images for the tree, created lazily and kept in static fields: a resource manager over
 * the assembly's BTTree.Images resources, and one 16x16 bitmap used as the placeholder.
 */
namespace BTTree
{
    /// <summary>
    /// Images of the navigation tree. The default node image is a blank placeholder.
    /// </summary>
    internal class Images
    {
        private static System.Resources.ResourceManager _resourceManager;
        private static System.Drawing.Bitmap _bulletBallGlassBlue;

        internal static System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (_resourceManager == null)
                {
                    _resourceManager = new System.Resources.ResourceManager("BTTree.Images", typeof(Images).Assembly);
                }
                return _resourceManager;
            }
        }

        internal static System.Drawing.Bitmap bullet_ball_glass_blue
        {
            get
            {
                // The bitmap is created on first access and cached, so every caller, such as
                // FillImageList in BTTreeNodeCollection, gets the same 16x16 Bitmap instance
                // rather than a new one for each node.
                if (_bulletBallGlassBlue == null)
                {
                    _bulletBallGlassBlue = new System.Drawing.Bitmap(16, 16);
                }
                return _bulletBallGlassBlue;
            }
        }
    }
}
