/*
 * Lists operator kinds for computed values: sum, difference, concatenation and unknown.
 */
namespace CalraVia.GalviVex.Model
{
    internal enum ComputedOperatorType
    {
        sum,
        diff,
        concat,
        unknown
    }
}
