using System.Collections.Generic;

namespace CalraVia.Core.ParametersManagement
{
    /// <summary>
    /// A node of a tree of categories and parameters (the Modbus nodes that the user can show or hide):
    /// its text, its check state, the item it stands for and its children
    /// </summary>
    public class GenericTreeItem
    {
        public GenericTreeItem()
        {
            Children = new List<GenericTreeItem>();
        }

        /// <summary>
        /// The text shown for the node
        /// </summary>
        public string Desc { get; set; }

        /// <summary>
        /// Checked (shown), unchecked (hidden), or null when not decided
        /// </summary>
        public bool? IsChecked { get; set; }

        /// <summary>
        /// The category or parameter the node stands for
        /// </summary>
        public GenericItem LinkedItem { get; set; }

        public List<GenericTreeItem> Children { get; set; }
    }
}
