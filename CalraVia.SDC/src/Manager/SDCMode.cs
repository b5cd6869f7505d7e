/*
 * Three mode values, where Undefined is the default value because it is zero.
 */
namespace CalraVia.SDC.Manager
{
    public enum SDCMode
    {
        Undefined,
        Static,
        Dynamic
    }
}
