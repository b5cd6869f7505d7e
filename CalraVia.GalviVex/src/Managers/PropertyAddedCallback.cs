/*
 * Declares a callback that receives the added GridEntity.
 */
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Managers
{
    internal delegate void PropertyAddedCallback(GridEntity ntt);
}
