/*
 * Wraps a WinForms TreeView in a user control and gives the manager a small API for filling,
 * selecting, renaming, removing and styling nodes. InitComponent must run before the control is
 * used: it adds the TreeView, docks it and hooks mouse clicks. Those clicks are re-raised as
 * NodeSelected. Most methods that touch nodes check InvokeRequired and re-run themselves on the UI
 * thread through Invoke. Bulk changes are wrapped in BeginUpdate/EndUpdate so the tree repaints
 * once instead of once per node.
 */
using System.Collections.Generic;
namespace CalraVia.BTTree.Gui
{
    partial class BTTree
    {
        /// <summary>
        /// Created when the field is initialized but shown only after InitComponent adds it to
        /// Controls. It is internal so BTTreeManager.Draw can hand it to
        /// BTTreeUtility.AddNodesToTreeView.
        /// </summary>
        internal System.Windows.Forms.TreeView treeView = new System.Windows.Forms.TreeView();

        /// <summary>
        /// Raised only from mouse clicks in treeView_NodeMouseClick. Setting SelectedNode from code
        /// through SelectNode does not raise it.
        /// </summary>
        public event System.Windows.Forms.TreeViewEventHandler NodeSelected;

        public void SetTreeviewTag(string tag)
        {
            treeView.Tag = tag;
        }

        public void ClearNodes()
        {
            // Clearing between BeginUpdate and EndUpdate avoids a repaint for every removed node.
            treeView.BeginUpdate();
            treeView.Nodes.Clear();
            treeView.EndUpdate();
        }

        public void ExpandAll()
        {
            treeView.ExpandAll();
        }

        /// <summary>
        /// Called once by BTTreeManager.Init right after construction. UnInit undoes the handler
        /// hookup and the control addition.
        /// </summary>
        public void InitComponent()
        {
            this.treeView.Location = new System.Drawing.Point(0, 0);
            this.treeView.Name = "treeView";
            this.treeView.ShowLines = false;
            
            this.Controls.Add(this.treeView);
            this.Dock = System.Windows.Forms.DockStyle.Fill;
            this.treeView.Dock = System.Windows.Forms.DockStyle.Fill;
            
            treeView.NodeMouseClick += new System.Windows.Forms.TreeNodeMouseClickEventHandler(treeView_NodeMouseClick);
        }

        private void treeView_NodeMouseClick(object sender, System.Windows.Forms.TreeNodeMouseClickEventArgs e)
        {
            if (NodeSelected != null)
            {
                // The node is found from the click coordinates, and the click event args become
                // TreeViewEventArgs. A null node is passed on as is, and
                // BTTreeManager.BTTreeNodeSelected ignores it.
                NodeSelected(sender, new System.Windows.Forms.TreeViewEventArgs(treeView.GetNodeAt(e.X, e.Y)));
            }
        }

        public void SelectNode(CalraVia.BTTree.Model.BTTreeTreeNode selectedNode)
        {
            // When called from a worker thread, Invoke runs this same method synchronously on the
            // UI thread, where InvokeRequired is false and the else branch assigns the node.
            if (treeView.InvokeRequired)
            {
                treeView.Invoke((System.Windows.Forms.MethodInvoker)delegate { this.SelectNode(selectedNode); });
            }
            else
            {
                treeView.SelectedNode = selectedNode;
            }
        }

        public void SetImageList(System.Windows.Forms.ImageList l)
        {
            treeView.ImageList = l;
        }

        public void SetTextNode(CalraVia.BTTree.Model.BTTreeTreeNode node2rename)
        {
            if (treeView.InvokeRequired)
            {
                treeView.Invoke((System.Windows.Forms.MethodInvoker)delegate { this.SetTextNode(node2rename); });
            }
            else
            {
                // Recomputes the label from the node's TextId, localization flag and count.
                // ChangeLanguage relies on this after swapping resource managers.
                node2rename.Text = node2rename.GetNodeDescription();
            }
        }

        public void SetTextNode(CalraVia.BTTree.Model.BTTreeTreeNode node, string newText)
        {
            // Same UI-thread marshalling as the overload above, with the test inverted. Here the
            // text is given by the caller and not derived from the node.
            if (!treeView.InvokeRequired)
            {
                node.Text = newText;
            }
            else
            {
                treeView.Invoke((System.Windows.Forms.MethodInvoker)delegate { this.SetTextNode(node, newText); });
            }
        }

        public void UnInit()
        {
            // A new delegate for the same method on the same instance compares equal to the one
            // added in InitComponent, so this detaches it.
            treeView.NodeMouseClick -= new System.Windows.Forms.TreeNodeMouseClickEventHandler(treeView_NodeMouseClick);
            Controls.Remove(this.treeView);
        }

        public bool RemoveNode(CalraVia.BTTree.Model.BTTreeTreeNode node)
        {
            if (node == null)
            {
                // Nothing to remove: reports failure without touching the tree.
                return false;
            }
            try
            {
                if (treeView.InvokeRequired)
                {
                    treeView.Invoke((System.Windows.Forms.MethodInvoker)delegate { treeView.Nodes.Remove(node); });
                }
                else
                {
                    treeView.Nodes.Remove(node);
                }
                return true;
            }
            catch
            {
                // Any exception from the removal is reported with a localized message box, and the
                // method returns false.
                System.Windows.Forms.MessageBox.Show(CalraVia.BTTree.Localization.Localize.GetString("err.nodeNotRemoved"));
            }
            return false;
        }

        public bool SetFontStyle(List<CalraVia.BTTree.Model.BTTreeTreeNode> nodeCollection, System.Drawing.FontStyle fontStyle)
        {
            if (treeView.InvokeRequired)
            {
                treeView.Invoke((System.Windows.Forms.MethodInvoker)delegate { this.SetFontStyle(nodeCollection, fontStyle); });
                // Off the UI thread, the result of the invoked call is discarded and true is
                // returned.
                return true;
            }
            else
            {
                treeView.BeginUpdate();
                foreach (CalraVia.BTTree.Model.BTTreeTreeNode node in nodeCollection)
                {
                    try
                    {
                        // A node without its own font takes the tree's font. The new font keeps
                        // that family and size and replaces only the style.
                        System.Drawing.Font oldFont = node.NodeFont ?? treeView.Font;
                        node.NodeFont = new System.Drawing.Font(oldFont.FontFamily, oldFont.Size, fontStyle);
                    }
                    catch (System.Exception ex)
                    {
                        // A node whose font cannot be created is skipped, and the loop goes on
                        // with the rest. The method still returns true.
                        continue;
                    }
                }
                treeView.EndUpdate();
                return true;
            }
        }

        public bool SetFontSize(List<CalraVia.BTTree.Model.BTTreeTreeNode> nodeCollection, float size)
        {
            if (treeView.InvokeRequired)
            {
                treeView.Invoke((System.Windows.Forms.MethodInvoker)delegate { this.SetFontSize(nodeCollection, size); });
                return true;
            }
            try
            {
                treeView.BeginUpdate();
                foreach (CalraVia.BTTree.Model.BTTreeTreeNode node in nodeCollection)
                {
                    System.Drawing.Font oldFont = node.NodeFont ?? treeView.Font;
                    // Keeps the family and style and replaces only the size. For example, 9pt Bold
                    // becomes 12pt Bold when size is 12.
                    node.NodeFont = new System.Drawing.Font(oldFont.FontFamily, size, oldFont.Style);
                }
                treeView.EndUpdate();
                return true;
            }
            catch (System.Exception ex)
            {
                // On the first failing node the update is ended and false is returned. Nodes
                // before it keep their new size.
                treeView.EndUpdate();
                
            }
            return false;
        }

        public bool SetFontColor(List<CalraVia.BTTree.Model.BTTreeTreeNode> nodeCollection, System.Drawing.Color c)
        {
            if (treeView.InvokeRequired)
            {
                treeView.Invoke((System.Windows.Forms.MethodInvoker)delegate { this.SetFontColor(nodeCollection, c); });
                return true;
            }
            try
            {
                treeView.BeginUpdate();
                foreach (CalraVia.BTTree.Model.BTTreeTreeNode node in nodeCollection)
                {
                    // Sets only the foreground color. Font family, size and style are untouched.
                    node.NodeForeColor = c;
                }
                treeView.EndUpdate();
                return true;
            }
            catch (System.Exception ex)
            {
               return false;
            }
        }


        public void ApplyTheme()
        {
            treeView.BeginUpdate();
            // Only top-level nodes are walked here, and each one's ApplyThemeRecursive call
            // handles what lies below it. Every entry in treeView.Nodes must be a BTTreeTreeNode,
            // or the foreach cast throws.
            foreach (CalraVia.BTTree.Model.BTTreeTreeNode node in treeView.Nodes)
            {
                node.ApplyThemeRecursive();
            }
            treeView.EndUpdate();
            // Refresh forces a repaint so the theme change is visible at once.
            treeView.Refresh();
        }

        internal void BeginUpdate()
        {
            // Paired with EndUpdateAndRefresh by BTTreeManager.ChangeLanguage to batch many text
            // changes.
            treeView.BeginUpdate();
        }

        internal void EndUpdateAndRefresh()
        {
            treeView.EndUpdate();
            treeView.Refresh();
        }
    }
}
