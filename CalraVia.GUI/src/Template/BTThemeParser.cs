using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core.Logging;
using Ionic.Zip;

namespace CalraVia.GUI.Template.v2
{
    /// <summary>
    /// Applies the application's look to controls: reading direction, the colours of themed tree nodes and
    /// the colours that the theme gives to the controls' tags.
    /// A theme is a zip holding theme.xml: &lt;theme&gt;&lt;style tag="standardForm/splitter" backColor="#FF6622" foreColor="Black"/&gt;&lt;/theme&gt;.
    /// </summary>
    public class BTThemeParser
    {
        #region Fields

        private const string ThemeXmlName = "theme.xml";

        private readonly Dictionary<string, Color[]> _styles = new Dictionary<string, Color[]>();

        #endregion

        #region Factory

        /// <summary>
        /// The parser of the theme themeName found in themeFileLocation, else in defaultThemeLocation;
        /// without a theme the controls keep their own look. The name, version file location and log levels
        /// are taken for the caller and not used here.
        /// </summary>
        public static BTThemeParser CreateInstance(string threadSafeName, string themeFileLocation, string themeName,
            string defaultThemeLocation, string themesVersionFileLocation, short themeLogLevel,
            LogComponentLevels componentsLogLevel)
        {
            BTThemeParser parser = new BTThemeParser();
            foreach (string folder in new string[] { themeFileLocation, defaultThemeLocation })
            {
                if (!string.IsNullOrEmpty(folder) && File.Exists(Path.Combine(folder, themeName)))
                {
                    parser.ReadTheme(Path.Combine(folder, themeName));
                    break;
                }
            }
            return parser;
        }

        #endregion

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
            Color[] style;
            string tag = control.Tag as string;
            if (tag != null && _styles.TryGetValue(tag, out style))
            {
                if (!style[0].IsEmpty)
                {
                    control.BackColor = style[0];
                }
                if (!style[1].IsEmpty)
                {
                    control.ForeColor = style[1];
                }
            }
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

        #region Private Methods

        /// <summary>
        /// Reads the styles of theme.xml in the theme zip
        /// </summary>
        private void ReadTheme(string themeFile)
        {
            using (ZipFile zip = ZipFile.Read(themeFile))
            {
                foreach (ZipEntry entry in zip)
                {
                    if (string.Equals(Path.GetFileName(entry.FileName), ThemeXmlName, System.StringComparison.OrdinalIgnoreCase))
                    {
                        XmlDocument doc = new XmlDocument();
                        using (Stream stream = entry.OpenReader())
                        {
                            doc.Load(stream);
                        }
                        foreach (XmlElement style in doc.SelectNodes("/theme/style"))
                        {
                            _styles[style.GetAttribute("tag")] = new Color[] { ReadColor(style, "backColor"), ReadColor(style, "foreColor") };
                        }
                    }
                }
            }
        }

        private static Color ReadColor(XmlElement style, string attribute)
        {
            string value = style.GetAttribute(attribute);
            return value.Length == 0 ? Color.Empty : ColorTranslator.FromHtml(value);
        }

        #endregion
    }
}
