/*
 * Recalculates every computed parameter the model returns, overwriting each one's Value with a
 * string built from its operand strings. Operands come from the parameter's ComputedInfo and are
 * combined according to its operator: joined with a separator and wrapped in a prefix and suffix,
 * added up, or subtracted from the first one.
 */
using System;
using System.Collections.Generic;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Utility
{
    internal class ComputedParametersUtils
    {
        /// <summary>
        /// Method used to fill all the computed parameters after each parameter value change
        /// </summary>
        /// <param name="model"></param>
        internal static void FillComputedParameters(Entities model)
        {
            List<Parameter> listComputedParams = model.GetComputedParameters();
            listComputedParams.ForEach((p) =>
                {
                    p.Value = CalculateValueOfComputedParamter(p, model);
                });
        }

        /// <summary>
        /// Calculate the new computed value based on the computed operator
        /// </summary>
        /// <param name="p"></param>
        /// <param name="model"></param>
        /// <returns></returns>
        private static string CalculateValueOfComputedParamter(Parameter p, Entities model)
        {
            string concatVal;
            switch (p.ComputedInfo.ComputedOperator)
            {
                case ComputedOperatorType.concat:
                    concatVal = string.Empty;
                    foreach (string s in p.ComputedInfo.GetListOfOperators(model))
                    {
                        // An operand that arrives while the result is still empty is taken without
                        // a separator, so leading empty operands vanish: operands "", "a", "b"
                        // with separator "-" give "a-b", but "a", "", "b" give "a--b".
                        if (concatVal.Equals(string.Empty))
                            concatVal = s;
                        else
                            concatVal = string.Format("{0}{1}{2}", concatVal, p.ComputedInfo.ConcatenationString, s);                        
                    }
                    return string.Format("{0}{1}{2}", p.ComputedInfo.Prefix, concatVal, p.ComputedInfo.Suffix);
                case ComputedOperatorType.sum:
                    int n = 0;
                    int sum = 0;
                    foreach (string s in p.ComputedInfo.GetListOfOperators(model))
                    {
                        // Operands that are not integers are skipped silently, so "3", "x", "4"
                        // sum to "7", and no valid operand gives "0".
                        if (Int32.TryParse(s, out n))
                            sum+=n;
                    }
                    return sum.ToString();
                case ComputedOperatorType.diff:
                    int n1 = 0;
                    int diff = 0;
                    bool isFirst = true;
                    foreach (string s in p.ComputedInfo.GetListOfOperators(model))
                    {
                        if (Int32.TryParse(s, out n1))
                        {
                            // The first operand that parses is the starting value and the rest are
                            // subtracted from it: "10", "x", "3", "2" give "5".
                            if (isFirst)
                            {
                                diff+= n1;
                                isFirst = false;
                            }
                            else
                            {
                                diff-=n1;                                
                            }
                        }
                    }
                    return diff.ToString();
                default:
                    // An unhandled operator makes the caller set the parameter's Value to null.
                    return null;
            }
        }
    }
}
