using System.Collections.Generic;

namespace CalraVia.Core.ParametersManagement
{
    /// <summary>
    /// The parameters of a device as a protocol reads them, handed to the subscribers of a
    /// protocol manager's ParametersUpdated (the Modbus monitoring path).
    /// </summary>
    public class ParametersTree
    {
        public ParametersTree()
        {
            NodesTreeWithCategoriesAndParameters = new List<GenericTreeItem>();
        }

        /// <summary>
        /// The categories and parameters as a tree (first item: the root)
        /// </summary>
        public List<GenericTreeItem> NodesTreeWithCategoriesAndParameters { get; set; }
    }
}
