/*
 * Column kinds for the layout, where Normal is the default zero value.
 */
namespace CalraVia.SDC.Model
{
    internal enum ColumnType
    {
        Normal,
        Splitter,
        Unknown
    }
}
