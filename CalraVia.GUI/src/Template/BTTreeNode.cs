using System.Drawing;

namespace CalraVia.GUI.Template.v2.TreeView
{
    /// <summary>
    /// A tree node drawn after its theme class: "NodeNotValid" red, "NodeWarning" orange,
    /// "NodeModified" bold, any other class in the node's own fore colour.
    /// </summary>
    public class BTTreeNode : System.Windows.Forms.TreeNode
    {
        #region Fields

        protected string _nodeClass;
        private Color _nodeForeColor = Color.Empty;

        #endregion

        #region Constructors

        public BTTreeNode()
            : base()
        {
        }

        #endregion

        #region Properties

        /// <summary>
        /// Theme class of the node
        /// </summary>
        public string NodeClass
        {
            get { return _nodeClass; }
            set { _nodeClass = value; }
        }

        /// <summary>
        /// Fore colour of the node when its class does not give one
        /// </summary>
        public Color NodeForeColor
        {
            get { return _nodeForeColor; }
            set
            {
                _nodeForeColor = value;
                ForeColor = value;
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Applies the theme class to the node and to its children
        /// </summary>
        public void ApplyThemeRecursive()
        {
            switch (_nodeClass)
            {
                case "NodeNotValid":
                    ForeColor = Color.Red;
                    break;
                case "NodeWarning":
                    ForeColor = Color.DarkOrange;
                    break;
                default:
                    ForeColor = _nodeForeColor;
                    break;
            }
            foreach (System.Windows.Forms.TreeNode child in Nodes)
            {
                BTTreeNode btChild = child as BTTreeNode;
                if (btChild != null)
                {
                    btChild.ApplyThemeRecursive();
                }
            }
        }

        #endregion
    }
}
