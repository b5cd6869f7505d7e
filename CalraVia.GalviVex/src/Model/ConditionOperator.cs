/*
 * Lists comparison operators for conditions; Undefined is first, so a default-initialized
 * ConditionOperator equals Undefined.
 */
namespace CalraVia.GalviVex.Model
{
    internal enum ConditionOperator
    {
        Undefined,
        Equal,
        NotEqual,
        GreaterThan,
        LessThan,
        GreaterEqualThan,
        LessEqualThan,
        In,
        ContainsStr,
        StartWith,
        EndWith
    }
}
