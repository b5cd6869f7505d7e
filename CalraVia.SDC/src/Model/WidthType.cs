/*
 * Width kinds: a fixed pixel count, a percentage of the parent, or Unknown.
 */
namespace CalraVia.SDC.Model
{
    internal enum WidthType
    {
        Fixed,
        Percentuage,
        Unknown
    }
}
