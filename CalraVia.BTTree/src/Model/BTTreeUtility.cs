/*
 * Static helpers for the tree: a shared theme parser slot, loading of the tree's text resources
 * for a language code from the assembly's folder, and copying a node collection into a WinForms
 * TreeView.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using CalraVia.Core.Resources;
using CalraVia.GUI.Template.v2;

namespace CalraVia.BTTree.Model
{
    internal static class BTTreeUtility
    {
        private static BTThemeParser _themeParser;

        internal static BTThemeParser ThemeParser
        {
            get { return _themeParser; }
            set { _themeParser = value; }
        }

        /// <summary>
        /// The strings resource name is built from the language code, so "de" gives
        /// BTTree.strings.de; the folder is the one that holds the executing assembly.
        /// </summary>
        internal static TxtResourceManager GetResourceManager(string langCode)
        {
            return LanguageManager.InitLanguage("BTTree.Resources",
                                                String.Format("BTTree.strings.{0}", langCode),
                                                langCode,
                                                Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
        }

        /// <summary>
        /// Adds the visible root nodes of the collection, with their visible children, to the tree view
        /// </summary>
        internal static void AddNodesToTreeView(TreeView treeView, BTTreeNodeCollection collection)
        {
            // BeginUpdate and EndUpdate hold back repainting while all the roots and their
            // subtrees are added, so the view redraws once at the end.
            treeView.BeginUpdate();
            foreach (BTTreeTreeNode root in collection.GetRootNodes())
            {
                if (!root.Visible)
                {
                    continue;
                }
                treeView.Nodes.Add(root);
                AddChildNodes(root);
            }
            treeView.EndUpdate();
        }

        /// <summary>
        /// Recurses over ChildNodes and never visits the children of a hidden node, so hiding a
        /// node also hides its whole subtree.
        /// </summary>
        private static void AddChildNodes(BTTreeTreeNode father)
        {
            foreach (BTTreeTreeNode child in father.ChildNodes)
            {
                if (!child.Visible)
                {
                    continue;
                }
                AddChildNode(father, child);
                AddChildNodes(child);
            }
        }

        internal static void AddChildNode(BTTreeTreeNode father, BTTreeTreeNode child)
        {
            father.Nodes.Add(child);
        }
    }
}
