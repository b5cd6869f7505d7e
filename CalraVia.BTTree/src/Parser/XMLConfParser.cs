/*
 * Builds a BTTreeNodeCollection from the configuration XML. Each top-level bttree/node becomes a
 * root BTTreeTreeNode, whose constructor is handed the node table. Images are then loaded, and
 * every node's image keys are set.
 */
using System.Xml;
using CalraVia.BTTree.Model;

namespace CalraVia.BTTree.Parser
{
    /// <summary>
    /// Reads the nodes of the tree's configuration: bttree/node, each with child node elements
    /// (attributes id, text, linkedCategory, imageName, imagePath, class, visible)
    /// </summary>
    internal static class XMLConfParser
    {
        private const string BTTREE_XML_NODES = "bttree/node";

        internal static BTTreeNodeCollection ParseConfXml(XmlDocument configurationXml, string callerId, string imageRoot, string nodeClass, bool localize)
        {
            BTTreeNodeCollection collection = new BTTreeNodeCollection();
            // Replaced before any node is added, so that GetRowListOfNodes, and with it the tree,
            // follows the order of the configuration.
            collection.HtNodes = new InsertionOrderHashtable();
            foreach (XmlNode node in configurationXml.SelectNodes(BTTREE_XML_NODES))
            {
                BTTreeTreeNode root = new BTTreeTreeNode(node, true, imageRoot, nodeClass, collection.HtNodes, localize);
                collection.HtNodes.Add(root.Id, root);
            }
            // Runs after all the roots are built, so each ImageName already has an image in the
            // list before nodes point ImageKey and SelectedImageKey at it.
            collection.FillImageList(callerId);
            foreach (BTTreeTreeNode n in collection.GetRowListOfNodes())
            {
                n.ImageKey = n.ImageName;
                n.SelectedImageKey = n.ImageName;
            }
            return collection;
        }
    }
}
