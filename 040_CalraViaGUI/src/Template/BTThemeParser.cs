using System.Windows.Forms;

namespace CalraVia.GUI.Template.v2
{
    /// <summary>
    /// Applies the application's look to controls: reading direction and the colours of themed tree nodes.
    /// </summary>
    public class BTThemeParser
    {
        #region Properties

        /// <summary>
        /// Right-to-left reading (Arabic)
        /// </summary>
        public bool RightToLeft { get; set; }

        #endregion

        #region Public Methods

        /// <summary>
        /// Applies the theme to a control and its children
        /// </summary>
        public void ApplyTheme(Control control)
        {
            if (control == null)
            {
                return;
            }
            control.RightToLeft = RightToLeft ? System.Windows.Forms.RightToLeft.Yes : System.Windows.Forms.RightToLeft.No;
            System.Windows.Forms.TreeView tree = control as System.Windows.Forms.TreeView;
            if (tree != null)
            {
                foreach (TreeNode node in tree.Nodes)
                {
                    TreeView.BTTreeNode btNode = node as TreeView.BTTreeNode;
                    if (btNode != null)
                    {
                        btNode.ApplyThemeRecursive();
                    }
                }
            }
            foreach (Control child in control.Controls)
            {
                ApplyTheme(child);
            }
        }

        #endregion
    }
}
