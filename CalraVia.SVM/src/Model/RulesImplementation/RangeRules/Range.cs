using System;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    /// <summary>
    /// Describes the inclusive range.
    /// </summary>
    internal class Range
    {
        /// <summary>
        /// Lower bound.
        /// </summary>
        private ulong lowerBound;
        /// <summary>
        /// Upper bound.
        /// </summary>
        private ulong upperBound;
        /// <summary>
        /// The addition to the lowerBound affecting calculation.
        /// </summary>
        private ulong lowerBoundAddendum;
        /// <summary>
        /// The addition to the upperBound affecting calculation.
        /// </summary>
        private ulong upperBoundAddendum;
        /// <summary>
        ///  Range type.
        /// </summary>
        private RangeRuleType type;
       
        /// <summary>
        /// Returns real lower bound.
        /// </summary>
        internal ulong RealLBound
        {
            get { return lowerBound + lowerBoundAddendum; }
        }
        /// <summary>
        /// Returns real upper bound.
        /// </summary>
        internal ulong RealUBound
        {
            get { return upperBound + upperBoundAddendum; }
        }
      
       
        /// <summary>
        /// Buld the range as [lowerbound, upperbound] with addendums to 0 value.
        /// </summary>
        /// <param name="t">Range type as in/out range.</param>
        /// <param name="lb">lower bound value.</param>
        /// <param name="ub">upper bound value.</param>
        internal Range (RangeRuleType t, ulong lb, ulong ub) : this (t,lb,ub,0,0)
	    {
	    }
        /// <summary>
        /// Builds the bound as [lowerbound +lowerboundaddiction, upperbound + upperboundaddiction].
        /// </summary>
        /// <param name="t">Range type.</param>
        /// <param name="lb">lower bound value.</param>
        /// <param name="ub">upper bound value.</param>
        /// <param name="lba">addendum to the lower bound value.</param>
        /// <param name="uba">addendum to the upper bound value.</param>
        internal Range(RangeRuleType t, ulong lb, ulong ub, ulong lba, ulong uba)
        {
            type = t;
            lowerBound = lb;
            lowerBoundAddendum = lba;
            upperBound = ub;
            upperBoundAddendum = uba;
        }
        /// <summary>
        /// Evaluates the val receieved.
        /// </summary>
        /// <param name="val">Value to check if it is in the range.</param>
        /// <returns>True if the value in the range.</returns>
        internal bool Evaluate(ulong val)
        {
            switch (this.type)
            {
                case RangeRuleType.InRange:
                    if (val >= this.RealLBound && val <= RealUBound) return true;
                    break;
                case RangeRuleType.OutOfRange:
                    if (val < this.RealLBound || val > RealUBound) return true;
                    break;
            }
            return false;
        }
    }
}
