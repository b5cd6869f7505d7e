/*
 * Holds a condition that tests a list of integers against Value using a comparison keyword. In
 * SINGLE mode only the first integer is compared; otherwise every integer is compared and the
 * results are combined with AND or OR. Mode, Operator and Compare are stored upper-cased so that
 * configuration text matches the constants regardless of case. GetItemLeaf gives the path to the
 * tested items.
 */
using System;
using System.Collections.Generic;
using System.Text;
using CalraVia.SVM.Localization;
using CalraVia.Core.Exceptions;

namespace CalraVia.SVM.Utility
{
    internal class ControlNode
    {
        #region const

        private const string Mode_Single = "SINGLE";
        private const string Mode_All = "ALL";

        private const string Operator_And = "AND";
        private const string Operator_Or = "OR";

        private const string Compare_Equal = "EQUALS";
        private const string Compare_NotEqual = "DIFFERS";

        private const string Compare_Greater = "MAJOR";
        private const string Compare_Less = "MINOR";

        private const string Compare_GreaterOrEqual = "MAJOREQUALS";
        private const string Compare_LessOrEqual = "MINOREQUALS";

        #endregion

        #region var

        private string _mode;
        private string _operator;
        private string _compare;

        #endregion

        #region #

        internal string DataSource
        {
            get;
            set;
        }

        internal string Leaf
        {
            get;
            set;
        }

        internal string Item
        {
            get;
            set;
        }

        internal string Attribute
        {
            get;
            set;
        }

        internal string Mode
        {
            get
            {
                return _mode;
            }
            // Null is stored as null rather than passed to ToUpper.
            set
            {
                if (value == null)
                    _mode = value;
                else
                    _mode = value.ToUpper();
            }
        }

        internal string Operator
        {
            get
            {
                return _operator;
            }
            set
            {
                if (value == null)
                    _operator = value;
                else
                    _operator = value.ToUpper();
            }
        }

        internal string Compare
        {
            get { return _compare; }
            set
            {
                if (value == null)
                    _compare = value;
                else
                    _compare = value.ToUpper();                    
            }
        }

        internal int Value
        {
            get;
            set;
        }

        #endregion

        #region Constructor

        /// <summary>
        /// The defaults are Item "item" and SINGLE mode; Operator and Compare stay null until they
        /// are set.
        /// </summary>
        internal ControlNode()
        {
            Item = "item";            
            Mode = Mode_Single;
        }

        #endregion

        #region Methods
        

        internal string GetItemLeaf()
        {
            // Without a DataSource, Leaf is used as is; with DataSource "ds" and the default Item,
            // the result is "ds/item".
            if (string.IsNullOrEmpty(DataSource))
                return Leaf;
            else
                return string.Format("{0}/{1}", DataSource, Item);
            
        }

        internal bool IsControlCondition(List<int> values)
        {
            // A null or empty list always yields false, whatever the mode or operator.
            if (values == null || values.Count <= 0)
                return false;

            // Only values[0] counts in SINGLE mode; any other Mode text takes the multi-value
            // path.
            if (Mode.Equals(Mode_Single))
                return CompareValue(values[0]);
            else
            {

                // AND stops at the first failing value and OR at the first passing one; for
                // example, values 1 and 5 with MAJOR 3 give false under AND at 1, and true under
                // OR at 5.
                foreach (int i in values)
                {
                    if (Operator.Equals(Operator_And))
                    {
                        if (!CompareValue(i))
                            return false;
                    }
                    else if (Operator.Equals(Operator_Or))
                    {
                        if (CompareValue(i))
                            return true;
                    }
                }
            }

            // This point is reached when the loop did not stop early: under AND it means all
            // values passed, under OR it means none did, and any other operator compares nothing
            // and returns false.
            if (Operator.Equals(Operator_And))
                return true;
            else
                return false;

        }

        private bool CompareValue(int actualValue)
        {
            // An unrecognised keyword throws BTException carrying the keyword; MAJOR means greater
            // than Value and MINOR means less than Value.
            switch (Compare.ToUpper())
            {
                case Compare_Equal:
                    return actualValue == Value;
                case Compare_NotEqual:
                    return !(actualValue == Value);
                case Compare_Greater:
                    return actualValue > Value;
                case Compare_GreaterOrEqual:
                    return actualValue >= Value;
                case Compare_Less:
                    return actualValue < Value;
                case Compare_LessOrEqual:
                    return actualValue <= Value;
                default:
                    throw new BTException(Localize.GetString("err.CompareOperatorNotValid", Compare));

            }
        }        

        #endregion
    }
}
