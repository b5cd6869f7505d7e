/*
 * Declares a callback that receives the modified GridCellEntity.
 */
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Managers
{
    internal delegate void PropertyModifiedCallback(GridCellEntity col);
}
