/*
 * Stores the tree's nodes in a hashtable keyed by node id, together with an image list of 16x16,
 * 32-bit images. Most queries rebuild a flat list from the table on every call (GetRowListOfNodes)
 * and filter it with LINQ, so their order follows the table's enumeration, which is insertion
 * order when XMLConfParser installs an InsertionOrderHashtable. Parent links are held as FatherId
 * values: GetAffectedNodes walks them downward, while AddDynamicNode climbs from a dynamic node to
 * its first static ancestor and then attaches the chain back down beneath it.
 */
using System;
using System.Linq;

namespace CalraVia.BTTree.Model
{
    internal class BTTreeNodeCollection
    {
		public System.Windows.Forms.ImageList ImageList { set; get; }
        /// <summary>
        /// Keys are node ids and values are BTTreeTreeNode; the setter lets a parser replace the
        /// default Hashtable with an ordered one.
        /// </summary>
        public System.Collections.Hashtable HtNodes { set; get; }
        public BTTreeNodeCollection()
        {
            HtNodes = new System.Collections.Hashtable();
            CreateImageList();
        }
        private void CreateImageList()
        {
            ImageList = new System.Windows.Forms.ImageList()
            {
                ImageSize = new System.Drawing.Size(16, 16),
                ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit,
            };
        }
        /// <summary>
        /// Empties each node's TreeNode children, but the nodes themselves stay in HtNodes.
        /// </summary>
        internal void ClearAllNodes()
        {
            GetRowListOfNodes().ForEach(delegate(BTTreeTreeNode node)
            {
                node.Nodes.Clear();
            });
        }
        internal void SetClassToAllNodes(System.String theClass)
        {
            GetRowListOfNodes().ForEach(delegate(BTTreeTreeNode node)
            {
                node.NodeClass = theClass;
            });
        }
		/// <summary>
		/// Nodes whose ImageName is Image.bullet_ball_glass_blue get the shared blank placeholder;
		/// the others load from ImageFullPath through SafeLoadImage, which runs for every node even
		/// when its key is already in the list.
		/// </summary>
		internal void FillImageList(System.String callerId)
		{
			GetRowListOfNodes().ForEach(delegate(BTTreeTreeNode tnode)
			{
				System.Drawing.Image value = tnode.ImageName.Equals("Image.bullet_ball_glass_blue")
					? global::BTTree.Images.bullet_ball_glass_blue
					: CalraVia.Core.Utils.BTUtil.SafeLoadImage(callerId, tnode.ImageFullPath);
		
				// Only the first node with a given ImageName adds an image; later nodes with the
				// same name reuse that key even if their paths differ.
				if (!ImageList.Images.ContainsKey(tnode.ImageName))
				{
					ImageList.Images.Add(tnode.ImageName, value);
				}
			});
		}
        internal System.Collections.Generic.List<BTTreeTreeNode> GetDynamicNodes()
        {
            var query =
                from node in GetRowListOfNodes()
                where null != node && node.IsDynamic
                select node;
            return query.ToList();
        }
        internal System.Collections.Generic.List<BTTreeTreeNode> GetStaticNodes()
        {
            var query =
                from node in GetRowListOfNodes()
                where null != node && !node.IsDynamic
                select node;
            return query.ToList();
        }
        internal System.Collections.Generic.List<BTTreeTreeNode> GetRootNodes()
        {
            var query =
                from node in GetRowListOfNodes()
                where null != node && node.IsRoot
                select node;
            return query.ToList();
        }
        /// <summary>
        /// Uses an as cast, so a value that is not a BTTreeTreeNode becomes null in the list;
        /// GetDynamicNodes, GetStaticNodes and GetRootNodes skip those nulls.
        /// </summary>
        internal System.Collections.Generic.List<BTTreeTreeNode> GetRowListOfNodes()
        {
            var result = new System.Collections.Generic.List<BTTreeTreeNode>();
            foreach (System.Collections.DictionaryEntry entry in HtNodes)
            {
                result.Add(entry.Value as BTTreeTreeNode);
            }
            return result;
        }
        /// <summary>
        /// Returns the node followed by its descendants in depth-first order. Example: A has
        /// children B and C, and B has child D, which gives A, B, D, C. Each recursive call begins
        /// with the child itself, and Skip(1) drops it because it was just added. With an id that
        /// is not in HtNodes, extendToChild false returns a list holding null; otherwise the child
        /// lookup dereferences null and throws.
        /// </summary>
        internal System.Collections.Generic.List<BTTreeTreeNode> GetAffectedNodes(System.String nodeId, System.Boolean extendToChild)
        {
            var result = new System.Collections.Generic.List<BTTreeTreeNode>();
            var node = GetNode(nodeId);
            result.Add(node);
            if (!extendToChild)
            {
                return result;
            }
            var childs = GetChildNodes(node);
            foreach (var child in childs)
            {
                result.Add(child);
                result.AddRange(GetAffectedNodes(child.Id, extendToChild).Skip(1));
            }
            return result;
        }
        /// <summary>
        /// Returns null for an id that is not in HtNodes.
        /// </summary>
        internal BTTreeTreeNode GetNode(System.String nodeId)
        {
            if (HtNodes.ContainsKey(nodeId))
            {
                return HtNodes[nodeId] as BTTreeTreeNode;
            }
            return null;
        }
        private System.Collections.Generic.List<BTTreeTreeNode> GetChildNodes(BTTreeTreeNode node)
        {
            // Children are found by matching FatherId against the node's Id, not through
            // TreeNode.Nodes.
            var query = 
                from n in GetRowListOfNodes()
                where System.String.Equals(n.FatherId, node.Id)
                select n;
            return query.ToList();
        }
        private System.Collections.Generic.List<BTTreeTreeNode> GetChildNodes(System.String nodeId)
        {
            return GetChildNodes(GetNode(nodeId));
        }
        /// <summary>
        /// Returns the first visible root in the table's enumeration order, or null when no root is
        /// visible.
        /// </summary>
        internal BTTreeTreeNode GetFirstVisibleRootNode()
        {
            var query =
                from ntt in GetRootNodes()
                where ntt.Visible
                select ntt;
            if(query.Count() == 0)
            {
                return null;
            }
            return query.ToList()[0];
        }
        /// <summary>
        /// Any exception is swallowed and reported as false, including the one thrown for a static
        /// node and the null dereference for an unknown id.
        /// </summary>
        public System.Boolean AddDynamicNode(System.String nodeId)
        {
            try
            {
                var dynamicNode = GetNode(nodeId);
                if (!dynamicNode.IsDynamic)
                {
                    throw new CalraVia.Core.Exceptions.BTException( 
                        String.Format(Localization.Localize.GetString("err.DynamicNodeRequired"), nodeId)
                    );
                }
                System.String staticNodeId;
                // Example: static S has dynamic child D1, and D1 has dynamic child D2. For D2 this
                // yields [D2, D1] with staticNodeId S, and AddDynamicNodes then attaches D1 under
                // S and D2 under D1.
                var dynamicNodesToAdd = GetDynamicNodesToAdd(dynamicNode, out staticNodeId);
                var father = GetNode(staticNodeId);
                AddDynamicNodes(father, dynamicNodesToAdd);
                return true;
            }
            catch
            {
            }
            return false;
        }
        /// <summary>
        /// Builds the chain from the top down. Each pass finds the list node whose FatherId is the
        /// current father, adds it as that father's TreeNode child and moves down to it. The loop
        /// stops when no node in the list hangs under the current father.
        /// </summary>
        private void AddDynamicNodes(BTTreeTreeNode father, System.Collections.Generic.List<BTTreeTreeNode> nodes)
        {
            BTTreeTreeNode nodeToAdd;
            while (null != father)
            {
                nodeToAdd = GetNextNodeToAdd(father.Id, nodes);
                if (null == nodeToAdd)
                {
                    return;
                }
                BTTreeUtility.AddChildNode(father, nodeToAdd);
                father = nodeToAdd;
            }
        }
        private System.Collections.Generic.List<BTTreeTreeNode> GetDynamicNodesToAdd(BTTreeTreeNode dynamicNode, out System.String staticNodeId)
        {
            var dynamicNodes = new System.Collections.Generic.List<BTTreeTreeNode>();
            dynamicNodes.Add(dynamicNode);
            BTTreeTreeNode father = GetNode(dynamicNode.FatherId); 
            // Climbs FatherId links up to the first ancestor that is not dynamic. A dynamic node
            // without such an ancestor ends in an exception, which AddDynamicNode turns into
            // false.
            while (father.IsDynamic)
            {
                dynamicNodes.Add(father);
                father = GetNode(father.FatherId);
            }
            staticNodeId = father.Id;
            return dynamicNodes;
        }
        private BTTreeTreeNode GetNextNodeToAdd(System.String id, System.Collections.Generic.List<BTTreeTreeNode> nodes)
        {
            foreach (var node in nodes)
            {
                if (node.FatherId.Equals(id))
                {
                    return node;
                }
            }
            return null;
        }
        /// <summary>
        /// Sets Visible for each status whose ID matches a node and skips statuses for unknown ids.
        /// Only the property changes here; AddNodesToTreeView reads it when the tree is built.
        /// </summary>
        internal void UpdateNodeStatus(System.Collections.Generic.List<CalraVia.Core.SDCCore.GUIItemStatus> nStatus)
        {
            nStatus.ForEach(delegate(CalraVia.Core.SDCCore.GUIItemStatus status)
            {
                BTTreeTreeNode bTTreeNode = GetNode(status.ID);
                if (null != bTTreeNode)
                {
                    bTTreeNode.Visible = status.IsVisible;
                }
            });
        }
    }
}
namespace CalraVia.BTTree.Manager
{
	public delegate void BTTreeLinkedNodeTextChanged(System.Int32 id, string categoryId, string value);
    public delegate void BTTreeNodeSelected(System.Int32 idPublisher, System.Windows.Forms.TreeViewEventArgs e);
}
