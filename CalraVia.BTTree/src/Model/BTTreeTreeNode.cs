/*
 * A tree node built from a configuration XML element, holding its id, text key, image location,
 * style class, visibility, father id and an optional count. The main constructor reads the
 * element's attributes, checks the required ones, then builds its child nodes from nested "node"
 * elements by calling itself. Each child is registered in the shared htNodes table by Id. The
 * displayed text comes from GetNodeDescription, which localizes TextId when LocalizeTag is set and
 * adds the count when it is positive.
 */
using System.Collections.Generic;
using System.IO;
using System.Xml;
using CalraVia.BTTree.Localization;
using CalraVia.Core.Exceptions;
using CalraVia.GUI.Template.v2.TreeView;

namespace CalraVia.BTTree.Model
{
    /// <summary>
    /// Summary description for BTTreeNode.
    /// </summary>
    public class BTTreeTreeNode : CalraVia.GUI.Template.v2.TreeView.BTTreeNode
    {
        const string BTTREE_XML_ATTRIBUTE_VISIBLE = "visible";

        string _id;
        string _imageName;
        string _imagePath;
        bool _isRoot;
        string _fatherId;
        List<BTTreeTreeNode> _childNodes;
        string _linkedCategory;
        bool _isDynamic;
        int _count;
        bool _visible;

        /// <summary>
        /// Example: TextId "files" with LocalizeTag false and _count 2 gives "files (2)". With
        /// LocalizeTag true, the text comes from Localize.GetString("files"). A count of 0 or less,
        /// such as the -1 set by the constructor, adds no suffix.
        /// </summary>
        internal string GetNodeDescription()
        {
            string nodeTxtDescription = TextId;
            if (LocalizeTag)
            {
                nodeTxtDescription = Localize.GetString(TextId);
            }
            if (_count > 0)
                return string.Format("{0} ({1})",nodeTxtDescription,_count.ToString());
            return nodeTxtDescription;
        }
        
        public int Count
        {
            get { return _count; }
            set { _count = value; }
        }

        /// <summary>
        /// Linked nodes take their text from a linked value. The manager skips them when
        /// relocalizing or resetting text.
        /// </summary>
        public bool isLinked
        {
            get { return !string.IsNullOrEmpty(_linkedCategory); }
        }

        public bool Visible
        {
            get { return _visible; }
            set { _visible = value; }
        }

        public List<BTTreeTreeNode> ChildNodes
        {
            get
            {
                return _childNodes;
            }
            set
            {
                _childNodes = value;
            }
        }

        public string Id
        {
            get
            {
                return _id;
            }
            set
            {
                _id = value;
            }
        }

        public string ImageName
        {
            get
            {
                return _imageName;
            }
            set
            {
                _imageName = value;
            }
        }

        public string ImagePath
        {
            get
            {
                return _imagePath;
            }
            set
            {
                _imagePath = value;
            }
        }

        public string FatherId
        {
            get
            {
                return _fatherId;
            }
            set
            {
                _fatherId = value;
            }
        }

        public bool IsRoot
        {
            get
            {
                return _isRoot;
            }
            set
            {
                _isRoot = value;
            }
        }

        public string TextId { get; set; }

        public string LinkedCategory
        {
            get { return _linkedCategory; }
            set { _linkedCategory = value; }
        }

        public bool IsDynamic
        {
            get { return _isDynamic; }
            set { _isDynamic = value; }
        }

        /// <summary>
        /// No image name gives null, and no path gives the bare name. Otherwise the two are
        /// combined, so path "icons" and name "a.png" give icons\a.png on Windows.
        /// </summary>
        public string ImageFullPath
        {
            get
            {
                if (string.IsNullOrEmpty(_imageName))
                    return null;
                if (string.IsNullOrEmpty(_imagePath))
                    return _imageName;
                return Path.Combine(_imagePath, _imageName);
            }
        }

        /// <summary>
        /// Set in the constructor before the first GetNodeDescription call, which reads it.
        /// </summary>
        internal bool LocalizeTag { get; set; }

        public BTTreeTreeNode()
            : base()
        {
        }

        /// <summary>
        /// Builds this node and its whole subtree. Only descendants are added to htNodes here; this
        /// node must be added by its caller. Since Hashtable.Add throws on a duplicate key, two
        /// nodes with the same id make construction fail.
        /// </summary>
        public BTTreeTreeNode(XmlNode node, bool isroot, string imagePath, string nodeClass, string fatherId, bool isDynamic, System.Collections.Hashtable htNodes, bool localize)
            : base()
        {
            // Starts at -1 so no count suffix shows until a count is set.
            _count = -1;
            _fatherId = fatherId;
            _isDynamic = isDynamic;
            LocalizeTag = localize;
            string attributeName = "id";
            // An id is required, and a missing one throws a localized BTException.
            if (node.Attributes[attributeName] != null)
            {
                _id = node.Attributes[attributeName].Value;
            }
            else
            {
                throw new BTException(string.Format(Localize.GetString("err.attributeMandatory"), attributeName, node.Name));
            }
            _linkedCategory = string.Empty;
            if (node.Attributes["linkedCategory"] != null)
            {
                _linkedCategory = node.Attributes["linkedCategory"].Value;
            }
            attributeName = "text";
            if (node.Attributes[attributeName] != null)
            {
                TextId = node.Attributes[attributeName].Value;
                // LocalizeTag is already set, so the first text is localized when requested.
                base.Text = GetNodeDescription();
            }
            else
            {
                // A node without text is allowed only when it is linked. Its label stays empty
                // until the linked value arrives.
                if (!string.IsNullOrEmpty(_linkedCategory))
                {
                    TextId = string.Empty;
                    base.Text = string.Empty;
                }
                else
                    throw new BTException(string.Format(Localize.GetString("err.attributeMandatory"), attributeName, node.Name));
            }

            // Default image used when the element names none.
            _imageName = "Image.bullet_ball_glass_blue";
            if (node.Attributes["imageName"] != null)
            {
                _imageName = node.Attributes["imageName"].Value;
            }
            // The element's own imagePath overrides the inherited one for this node only.
            if (node.Attributes["imagePath"] != null)
            {
                _imagePath = node.Attributes["imagePath"].Value;
            }
            else
            {
                _imagePath = imagePath;
            }

            _isRoot = isroot;
            // Root nodes drop any father id passed in. A dynamic root may still get one from the
            // fatherId attribute below.
            if (_isRoot)
            {
                _fatherId = null;
            }
            // The element's own class overrides the inherited default class.
            if (node.Attributes["class"] != null)
            {
                this._nodeClass = node.Attributes["class"].Value;
            }
            else
            {
                this._nodeClass = nodeClass;
            } 
            //VISIBLE
            _visible = true;
            bool visible;
            // A missing visible attribute, or one that is not "true" or "false", leaves the node
            // visible.
            if (node.Attributes[BTTREE_XML_ATTRIBUTE_VISIBLE] != null && bool.TryParse(node.Attributes[BTTREE_XML_ATTRIBUTE_VISIBLE].Value, out visible))
            {
                _visible = visible;
            }



            if (_childNodes == null)
                _childNodes = new List<BTTreeTreeNode>();
            foreach (XmlNode templateNode in node.SelectNodes("node"))
            {
                // Children get the imagePath and nodeClass arguments passed to this node, not this
                // node's own overrides. They also get this node's id as father and the same
                // isDynamic flag.
                BTTreeTreeNode childBTItem = new BTTreeTreeNode(templateNode, false, imagePath, nodeClass, _id, _isDynamic, htNodes, localize);
                _childNodes.Add(childBTItem);
                htNodes.Add(childBTItem.Id, childBTItem);
            }
            // For dynamic nodes, the fatherId attribute wins over the father id given by the
            // caller. This runs after the children were built with _id, so they are unaffected.
            if (_isDynamic)
            {
                attributeName = "fatherId";
                if (node.Attributes[attributeName] != null)
                {
                    _fatherId = node.Attributes[attributeName].Value;
                }
            }
        }

        /// <summary>
        /// Same as the main constructor, with no father id given.
        /// </summary>
        public BTTreeTreeNode(XmlNode node, bool isroot, string imagePath, string nodeClass, bool isDynamic, System.Collections.Hashtable htNodes, bool localize)
            : this(node, isroot, imagePath, nodeClass, null, isDynamic, htNodes, localize)
        { }

        /// <summary>
        /// Same as the main constructor, with no father id and isDynamic false.
        /// </summary>
        public BTTreeTreeNode(XmlNode node, bool isroot, string imagePath, string nodeClass, System.Collections.Hashtable htNodes, bool localize)
            : this(node, isroot, imagePath, nodeClass, null, false, htNodes, localize)
        { }
    }
}
