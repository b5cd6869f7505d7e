/*
 * Substring direction codes 1 and 2. The default value 0 names no member.
 */
namespace CalraVia.SVM.Utility
{
    enum SubstringOperation
    {
        FromStartToEnd = 1,
        FromEndToStart = 2
    }
}
