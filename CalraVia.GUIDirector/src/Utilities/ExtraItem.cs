/*
 * Describes one extra-file directory: whether it is mandatory, an integer action code, whether it
 * depends on configuration, and the items that depend on it.
 */
using System;
using System.Collections.Generic;

namespace CalraVia.GUIDirector.Utilities
{
    internal class ExtraItem
    {

        #region PROPERTIES

        internal string Dir { get; set; }
        internal bool Mandatory { get; set; }
        internal int Action { get; set; }
        internal bool ConfDependant { get; set; }
        internal List<ExtraItem> DependantItems { get; set; }

        internal ExtraItem(string dir, bool mandatory, int action, bool confDependant)
        {
            ConfDependant = confDependant;
            Dir = dir;
            Mandatory = mandatory;
            Action = action;
            DependantItems = new List<ExtraItem>();
        }

        /// <summary>
        /// Shorthand for a non-mandatory item with action 0 that does not depend on configuration.
        /// </summary>
        internal ExtraItem(string dir)
            : this(dir, false, 0, false)
        {}

        #endregion 

        internal void AddDependantItem(ExtraItem item)
        {
            // Recreates the list if a caller has set DependantItems to null through its setter.
            if (DependantItems == null)
                DependantItems = new List<ExtraItem>();
            DependantItems.Add(item);
        }

        public override string ToString()
        {
            // Gives text such as DIR:cfg;MANDATORY:True;ACTION:0.
            try
            {
                return string.Format("DIR:{0};MANDATORY:{1};ACTION:{2}", Dir, Mandatory, Action);
            }
            catch { return base.ToString(); }
        }

    }
}
