/*
 * Attaches to grid rows the image list named by each parameter's IdImgList, taken from an images
 * container, with images sized 16 by 16. One overload handles a single grid id. The other walks
 * IdList, so it needs a prior draw to have set that list, and it covers only the visible
 * parameters drawn then.
 */
using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;
using VisualHint.SmartPropertyGrid;
using CalraVia.GalviVex.Model;
using System.Windows.Forms;
using System.Drawing;

namespace CalraVia.GalviVex.StaticGrid
{
    class PGUtil
    {
        internal static void SetPropertyImgList(PGParametersManager pg, PGImagesContainer imgContainer, int id, Entities model)
        {
            // The grid id is turned back into a parameter id. Both the model parameter and the
            // grid row must exist, since neither lookup result is checked for null.
            string idParameter = pg.GetIdParameter(id.ToString());
            PropertyEnumerator pEnum = pg.FindProperty(id);
            Parameter p = model.GetParameter(idParameter);
            ImageList imgList = imgContainer.GetImageList(p.IdImgList);

            pEnum.Property.Value.ImageList = imgList;
            pEnum.Property.Value.ImageSize = new Size(16, 16);
        }

        internal static void SetPropertyImgList(PGParametersManager pg, PGImagesContainer imgContainer, Entities model)
        {
            string idParameter;
            PropertyEnumerator pEnum;
            Parameter p;
            ImageList imgList;

            foreach (int id in pg.IdList)
            {
                idParameter = pg.GetIdParameter(id.ToString());
                pEnum = pg.FindProperty(id);
                p = model.GetParameter(idParameter);
                imgList = imgContainer.GetImageList(p.IdImgList);

                pEnum.Property.Value.ImageList = imgList;
                pEnum.Property.Value.ImageSize = new Size(16, 16);
            }
        }
    }
}
