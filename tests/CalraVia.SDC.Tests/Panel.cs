/*
 * Builds the sample device's panel in a real form and gives tests ways to drive it as a user
 * would. The constructor wires the SDCManager, opens the sample project, shows the form and pumps
 * messages, so the control tree is ready when it returns. Find, Tree, Node, Grid and Button search
 * that live control tree, while Rows, Properties and Type work on whichever property page is
 * selected. Actions call Pump so the panel's reactions run before a test makes its checks.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.GUI.Template.v2;
using CalraVia.SDC;
using CalraVia.SdcComponent.Interfaces;

namespace CalraVia.SDC.Tests
{
    /// <summary>
    /// The panel of the sample device, built as the director's SDCFactory builds it, shown in a form,
    /// with the sample project open
    /// </summary>
    internal sealed class Panel : IDisposable
    {
        internal readonly string BasePath = AppDomain.CurrentDomain.BaseDirectory;
        internal readonly SDCManager Sdc;
        /// <summary>
        /// The same instance is handed to SetProjectXml, so tests read the manager's writes
        /// straight from this document.
        /// </summary>
        internal readonly XmlDocument Project = new XmlDocument();
        internal readonly Form Form = new Form();
        /// <summary>
        /// Every document passed by ProjectModified is kept here in the order raised, so tests can
        /// count the raises and check which document each one carried.
        /// </summary>
        internal readonly List<XmlDocument> Modified = new List<XmlDocument>();

        internal Panel()
        {
            // The English master table is used and the base directory serves as both paths, so the
            // SampleDevice folder must be copied next to the test binaries.
            Sdc = new SDCManager(new BTThemeParser(), "CalraVia", "Configurator", BasePath, BasePath, MasterTable("en"),
                "SampleDevice/sdc.xml", "en", false, 0, new Logger());
            // The handler is attached before the project is set, so no raise from opening onward
            // is missed.
            Sdc.ProjectModified += (sender, id, xml) => Modified.Add(xml);
            Sdc.InitComponents();
            Project.Load(Path.Combine(BasePath, "SampleDevice/default_project.xml"));
            Sdc.SetProjectXml(Project, SetProjectXmlAction.Open);
            Sdc.GoToStep(0);
            Form.Size = new System.Drawing.Size(900, 600);
            // The panel control is added before Show, so its handles are created when the form
            // first appears.
            Form.Controls.Add(Sdc.Sdc);
            Form.Show();
            Pump();
        }

        internal TxtResourceManager MasterTable(string lang)
        {
            return LanguageManager.InitLanguage("SampleDevice", "SampleDevice.strings." + lang, lang, Path.Combine(BasePath, "SampleDevice"));
        }

        internal static void Pump()
        {
            // Several passes let messages posted while handling earlier ones run as well, before
            // the test checks the controls.
            for (int i = 0; i < 5; i++)
            {
                Application.DoEvents();
            }
        }

        internal IEnumerable<T> Find<T>() where T : Control
        {
            return All(Form).OfType<T>();
        }

        /// <summary>
        /// Walks depth-first in pre-order and yields lazily, so each parent comes before its
        /// descendants and the search stops at the first match found by First.
        /// </summary>
        private static IEnumerable<Control> All(Control c)
        {
            foreach (Control child in c.Controls)
            {
                yield return child;
                foreach (Control d in All(child))
                {
                    yield return d;
                }
            }
        }

        internal TreeView Tree
        {
            // The panel holds more than one TreeView, and this predicate picks the configuration
            // tree; First throws if none matches.
            get { return Find<TreeView>().First(t => t.Visible || t.Nodes.Count > 1); }
        }

        internal TreeNode Node(string text)
        {
            // Matches by prefix on top-level nodes only, so "Users" finds "Users (2)" whatever its
            // counter shows.
            return Tree.Nodes.Cast<TreeNode>().First(n => n.Text.StartsWith(text));
        }

        internal System.Windows.Forms.PropertyGrid Grid
        {
            get { return Find<System.Windows.Forms.PropertyGrid>().First(); }
        }

        /// <summary>The property rows of the grid (items with a property descriptor)</summary>
        internal List<GridItem> Rows()
        {
            List<GridItem> rows = new List<GridItem>();
            // With nothing selected the grid has no item to climb from, and the result is empty.
            GridItem root = Grid.SelectedGridItem;
            if (root == null)
            {
                return rows;
            }
            while (root.Parent != null)
            {
                root = root.Parent;
            }
            Collect(root, rows);
            return rows;
        }

        private static void Collect(GridItem item, List<GridItem> rows)
        {
            // Category rows are skipped but their children are still visited, so properties under
            // every category are collected.
            if (item.GridItemType == GridItemType.Property && item.PropertyDescriptor != null)
            {
                rows.Add(item);
            }
            foreach (GridItem child in item.GridItems)
            {
                Collect(child, rows);
            }
        }

        /// <summary>Display name to value text of the properties shown</summary>
        internal Dictionary<string, string> Properties()
        {
            Dictionary<string, string> result = new Dictionary<string, string>();
            foreach (GridItem row in Rows())
            {
                System.ComponentModel.PropertyDescriptor pd = row.PropertyDescriptor;
                // Text comes from the property's own converter, as the grid displays it, and a
                // repeated label overwrites the earlier entry.
                result[row.Label] = pd.Converter.ConvertToString(pd.GetValue(null));
            }
            return result;
        }

        /// <summary>Types a text into a property, as the grid does: converted then set</summary>
        internal void Type(string displayName, string text)
        {
            // First throws when no row has this label, and a text the converter rejects throws
            // before anything is set.
            System.ComponentModel.PropertyDescriptor pd = Rows().First(r => r.Label == displayName).PropertyDescriptor;
            pd.SetValue(null, pd.Converter.ConvertFromString(text));
            Pump();
        }

        internal Button Button(string name)
        {
            return Find<Button>().First(b => b.Name == name);
        }

        /// <summary>Answers Yes to the next message box (the program asks before removing items)</summary>
        internal void AnswerYesToTheNextQuestion()
        {
            // A WinForms timer ticks on the UI thread, so it fires inside the modal box's message
            // loop; it must be started before the click that opens the box, because that click
            // does not return until the box closes.
            Timer timer = new Timer();
            timer.Interval = 200;
            timer.Tick += (s, e) =>
            {
                // Closing forms changes OpenForms, so a snapshot is walked, and every form other
                // than the panel's own is answered Yes.
                foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                {
                    if (f == Form)
                    {
                        continue;
                    }
                    timer.Stop();
                    f.DialogResult = DialogResult.Yes;
                    f.Close();
                }
            };
            timer.Start();
        }

        /// <summary>Clicks a tree node as the user does</summary>
        internal void Click(TreeNode node)
        {
            Tree.SelectedNode = node;
            // OnNodeMouseClick is protected, so it is reached by reflection to raise
            // NodeMouseClick as a real click would.
            System.Reflection.MethodInfo onClick = typeof(TreeView).GetMethod("OnNodeMouseClick", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic);
            System.Drawing.Rectangle r = node.Bounds;
            // The point lies inside the node's row, 2 pixels from its left edge and halfway down,
            // e.g. bounds X=20, Y=40, Height=16 give (22, 48).
            onClick.Invoke(Tree, new object[] { new TreeNodeMouseClickEventArgs(node, MouseButtons.Left, 1, r.X + 2, r.Y + r.Height / 2) });
            Pump();
        }

        public void Dispose()
        {
            // The form is closed before the manager is disposed, and the form itself is disposed
            // last.
            Form.Close();
            Sdc.Dispose();
            Form.Dispose();
        }
    }
}
