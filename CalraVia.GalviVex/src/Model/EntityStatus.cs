/*
 * Lists entity status levels; Ok is first, so it is the default value.
 */
namespace CalraVia.GalviVex.Model
{
    internal enum EntityStatus
    {
        Ok,
        Error,
        Warning
    }
}
