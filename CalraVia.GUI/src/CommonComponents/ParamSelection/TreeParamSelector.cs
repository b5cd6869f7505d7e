/*
 * Builds a check-box tree from a list of GenericTreeItem trees and writes the user's ticks back
 * into those same item objects. SetData mirrors each item into a TreeNode whose Tag holds the
 * item. GetData walks the nodes, copies each node's Checked into its item's IsChecked and returns
 * the list it was given. Checking or unchecking a node by hand gives every node below it the same
 * state. With textID set, the button captions are text ids instead of display words.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using CalraVia.Core.ParametersManagement;
using CalraVia.GUI.Template.v2;

namespace CalraVia.GUI.CommonComponents.ParamSelection
{
    /// <summary>
    /// Dialog with a tree of check boxes: the user picks the items (categories, parameters) to show.
    /// OK gives the tree back with the new check states.
    /// </summary>
    public class TreeParamSelector : Form
    {
        #region Fields

        private readonly TreeView _tree = new TreeView();
        private readonly Button _ok = new Button();
        private readonly Button _cancel = new Button();
        /// <summary>
        /// Starts empty, so GetData before SetData returns an empty list.
        /// </summary>
        private List<GenericTreeItem> _items = new List<GenericTreeItem>();

        #endregion

        #region Constructors

        public TreeParamSelector(string language, bool textID)
        {
            _tree.CheckBoxes = true;
            _tree.Dock = DockStyle.Fill;
            _tree.AfterCheck += Tree_AfterCheck;

            // With textID set, these captions are text ids, not words meant to be shown as they
            // are.
            _ok.Text = textID ? "genericText.ok" : "OK";
            _ok.DialogResult = DialogResult.OK;
            _cancel.Text = textID ? "genericText.cancel" : "Cancel";
            _cancel.DialogResult = DialogResult.Cancel;

            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 };
            buttons.Controls.Add(_cancel);
            buttons.Controls.Add(_ok);

            Controls.Add(_tree);
            Controls.Add(buttons);
            AcceptButton = _ok;
            CancelButton = _cancel;
            ClientSize = new Size(360, 480);
            StartPosition = FormStartPosition.CenterParent;
            ShowInTaskbar = false;
            Shown += (s, e) =>
            {
                // Theme is a property set after construction, so it is read only when the form
                // appears.
                if (Theme != null)
                {
                    Theme.ApplyTheme(this);
                }
            };
        }

        #endregion

        #region Properties

        public BTThemeParser Theme { get; set; }

        public CultureInfo UICulture { get; set; }

        #endregion

        #region Public Methods

        public void SetData(List<GenericTreeItem> items)
        {
            // A null argument becomes an empty list, so GetData never returns null.
            _items = items ?? new List<GenericTreeItem>();
            // BeginUpdate and EndUpdate stop the tree repainting once per added node.
            _tree.BeginUpdate();
            _tree.Nodes.Clear();
            foreach (GenericTreeItem item in _items)
            {
                _tree.Nodes.Add(CreateNode(item));
            }
            _tree.ExpandAll();
            _tree.EndUpdate();
        }

        /// <summary>
        /// The items with the check states the user chose
        /// </summary>
        public List<GenericTreeItem> GetData()
        {
            foreach (TreeNode node in _tree.Nodes)
            {
                ReadNode(node);
            }
            return _items;
        }

        #endregion

        #region Private Methods

        private static TreeNode CreateNode(GenericTreeItem item)
        {
            // The node starts checked unless IsChecked equals false. Tag keeps the item so that
            // ReadNode can write the node's state back into it.
            TreeNode node = new TreeNode(item.Desc) { Tag = item, Checked = item.IsChecked != false };
            foreach (GenericTreeItem child in item.Children)
            {
                node.Nodes.Add(CreateNode(child));
            }
            return node;
        }

        /// <summary>
        /// Changes the caller's item objects in place rather than copies, through the references
        /// held in Tag.
        /// </summary>
        private static void ReadNode(TreeNode node)
        {
            ((GenericTreeItem)node.Tag).IsChecked = node.Checked;
            foreach (TreeNode child in node.Nodes)
            {
                ReadNode(child);
            }
        }

        private void Tree_AfterCheck(object sender, TreeViewEventArgs e)
        {
            // Check changes made in code, including those made by SetChildren, arrive as Unknown.
            // This stops each child's change from starting another cascade, while mouse and
            // keyboard checks go on.
            if (e.Action == TreeViewAction.Unknown)
            {
                return;
            }
            // a category carries its parameters with it
            SetChildren(e.Node, e.Node.Checked);
        }

        /// <summary>
        /// Example: unchecking a category whose two parameters have no children sets both
        /// parameters to unchecked, then recurses into each and finds nothing more to change.
        /// </summary>
        private static void SetChildren(TreeNode node, bool isChecked)
        {
            foreach (TreeNode child in node.Nodes)
            {
                child.Checked = isChecked;
                SetChildren(child, isChecked);
            }
        }

        #endregion
    }
}
