using System.Collections;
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

        /// <summary>
        /// The values of the parameters (the children of the root's categories), by parameter id
        /// </summary>
        public Hashtable GetValues()
        {
            Hashtable values = new Hashtable();
            foreach (GenericTreeItem category in NodesTreeWithCategoriesAndParameters[0].Children)
            {
                foreach (GenericTreeItem parameter in category.Children)
                {
                    values[parameter.LinkedItem.Id] = ((GenericParameter)parameter.LinkedItem).Value;
                }
            }
            return values;
        }
    }
}
