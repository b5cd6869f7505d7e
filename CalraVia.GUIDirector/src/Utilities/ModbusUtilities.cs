/*
 * Flattens a tree of items into status entries, visiting each node before its children.
 */
using System;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.SDCCore;
using System.Collections.Generic;

namespace CalraVia.GUIDirector.Utilities
{
    /// <summary>
    /// GUI Directore area that contains all mdbus related utilities.
    /// </summary>
	internal static class ModbusUtilities
	{
        /// <summary>
        /// Only nodes[0] and its subtree are collected, and an empty list throws.
        /// </summary>
        internal static List<GUIItemStatus> GetTreeNodeStatus(List<GenericTreeItem> nodes)
		{
            List<GUIItemStatus> _nodeList = new List<GUIItemStatus>();
            // Declared null first so the lambda can call itself recursively.
            Action<GenericTreeItem> traverse = null;
            traverse = (n) =>
            {
                // A null IsChecked counts as checked.
                _nodeList.Add(new GUIItemStatus(n.LinkedItem.Id, n.Desc, n.IsChecked.HasValue ? n.IsChecked.Value : true));
                n.Children.ForEach(traverse);
            };

            // Apply to root first         
            traverse(nodes[0]);
            return _nodeList;
		}
	}
}
