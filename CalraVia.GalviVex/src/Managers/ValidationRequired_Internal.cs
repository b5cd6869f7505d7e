/*
 * Declares a parameterless callback used to request validation.
 */
namespace CalraVia.GalviVex.Managers
{
    internal delegate void ValidationRequired_Internal();
}
