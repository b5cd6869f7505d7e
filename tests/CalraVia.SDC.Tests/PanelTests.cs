/*
 * Checks the panel end to end with xUnit, each fact building a fresh Panel in a using block so
 * that no state is carried from one test to the next. Tests drive the controls as a user does
 * through Panel's helpers, then check both what the controls show and what was written into the
 * project XML. Expected texts and numbers are those of the sample project: three top-level nodes,
 * two users and a volume of 7.
 */
using System.Linq;
using System.Windows.Forms;
using CalraVia.Core.Validation.ProjectsValidity;
using Xunit;

namespace CalraVia.SDC.Tests
{
    public class PanelTests
    {
        [Fact]
        public void OpensTheSampleProjectWithTreeAndParameters()
        {
            using (Panel panel = new Panel())
            {
                string[] nodes = panel.Tree.Nodes.Cast<TreeNode>().Select(n => n.Text).ToArray();
                // The Users counter reflects the two user items in the sample project.
                Assert.Equal(new[] { "General", "Network", "Users (2)" }, nodes);
                var props = panel.Properties();
                Assert.Equal("Sample project", props["Project name"]);
                Assert.Equal("Italiano", props["Language"]);
                Assert.Equal("7", props["Volume"]);
            }
        }

        [Fact]
        public void EditingAParameterWritesTheProjectAndRaisesProjectModified()
        {
            using (Panel panel = new Panel())
            {
                // The text is converted and set through the property descriptor, as the grid would
                // do it.
                panel.Type("Volume", "9");
                Assert.Equal("9", panel.Project.SelectSingleNode("configurator/setup/device/volume").InnerText);
                Assert.Single(panel.Modified);
                // The raise carries the very document that was opened, not a copy of it.
                Assert.Same(panel.Project, panel.Modified[0]);
            }
        }

        [Fact]
        public void AnOutOfRangeValueIsRefused()
        {
            using (Panel panel = new Panel())
            {
                // The value 42 lies outside what the volume accepts, so it is refused.
                panel.Type("Volume", "42");
                Assert.Equal("7", panel.Project.SelectSingleNode("configurator/setup/device/volume").InnerText);
                Assert.Equal("7", panel.Properties()["Volume"]);
                // A refused value raises no ProjectModified at all.
                Assert.Empty(panel.Modified);
            }
        }

        [Fact]
        public void AddingAndRemovingAnItemChangesTheProjectAndTheCounter()
        {
            using (Panel panel = new Panel())
            {
                // the item page shown a second time, with its focused cell
                panel.Click(panel.Node("Users"));
                panel.Click(panel.Node("General"));
                panel.Click(panel.Node("Users"));
                // The counter in the node text follows the item count, going from 2 to 3.
                panel.Button("btnAddItem").PerformClick();
                Panel.Pump();
                Assert.Equal(3, panel.Project.SelectNodes("configurator/users/item").Count);
                Assert.Equal("Users (3)", panel.Node("Users").Text);

                DataGridView rows = panel.Find<DataGridView>().First();
                rows.ClearSelection();
                rows.Rows[0].Selected = true;
                // The removal asks for confirmation in a modal box, so the answer is armed before
                // the click that opens it.
                panel.AnswerYesToTheNextQuestion();
                panel.Button("btnRemove").PerformClick();
                Panel.Pump();
                // The first row's item is gone, and the item just added remains last.
                Assert.Equal(new[] { "bob", "user" }, panel.Project.SelectNodes("configurator/users/item/name").Cast<System.Xml.XmlNode>().Select(n => n.InnerText).ToArray());
                Assert.Equal("Users (2)", panel.Node("Users").Text);
            }
        }

        [Fact]
        public void TypingInAnItemsCellWritesTheTextIntoTheProject()
        {
            using (Panel panel = new Panel())
            {
                panel.Click(panel.Node("Users"));
                DataGridView rows = panel.Find<DataGridView>().First();
                // Row 0 is found by its shown text rather than by column index.
                rows.CurrentCell = rows.Rows[0].Cells.Cast<DataGridViewCell>().First(c => "alice".Equals(c.FormattedValue));
                rows.BeginEdit(true);
                // The ampersand checks that the value is stored as text, since InnerText reads it
                // back unescaped.
                rows.EditingControl.Text = "Tom & Jerry";
                rows.EndEdit();
                Panel.Pump();
                Assert.Equal("Tom & Jerry", panel.Project.SelectSingleNode("configurator/users/item/name").InnerText);
            }
        }

        [Fact]
        public void ClickedNodesShowTheirPageAndValidationResultsColourAndSelect()
        {
            using (Panel panel = new Panel())
            {
                panel.Click(panel.Node("Network"));
                // Sorted, so the check does not depend on the order of the grid's rows.
                Assert.Equal(new[] { "DHCP", "IP address" }, panel.Properties().Keys.OrderBy(k => k).ToArray());

                panel.Click(panel.Node("General"));
                // A single error on the ip leaf under network, wrapped into a group as a
                // validation run hands it over.
                ValidityItem item = new ValidityItem();
                item.Severity = Severity.Error;
                item.Leaf = "configurator/setup/network/ip";
                item.ItemValidityDescription = "address in use";
                ProjectValidity validity = new ProjectValidity(-100);
                validity.Add(item);
                ProjectValidityGroup group = new ProjectValidityGroup();
                group.Add(validity);
                panel.Sdc.ProjectValidated(group);
                Panel.Pump();
                // Only the node whose page holds the failing leaf is coloured red.
                Assert.Equal(System.Drawing.Color.Red, panel.Node("Network").ForeColor);
                Assert.NotEqual(System.Drawing.Color.Red, panel.Node("General").ForeColor);

                // A double click on the result selects the node and the failing property row.
                panel.Sdc.ValidityItemDoubleClick(item);
                Panel.Pump();
                Assert.Same(panel.Node("Network"), panel.Tree.SelectedNode);
                Assert.Equal("IP address", panel.Grid.SelectedGridItem.Label);
            }
        }

        [Fact]
        public void TabNavigationAndLanguageChangeRelabelThePanel()
        {
            using (Panel panel = new Panel())
            {
                // The tab control with exactly two pages is chosen among any others in the panel.
                TabControl tabs = panel.Find<TabControl>().First(t => t.TabCount == 2);
                Assert.Equal(new[] { "Configuration", "Summary" }, tabs.TabPages.Cast<TabPage>().Select(t => t.Text).ToArray());
                tabs.SelectedIndex = 1;
                Panel.Pump();
                // The summary tree is the one visible tree that has nodes.
                Assert.Equal("Summary", panel.Find<TreeView>().Single(t => t.Visible && t.Nodes.Count > 0).Nodes[0].Text);

                tabs.SelectedIndex = 0;
                Panel.Pump();
                // The Italian master table is loaded from the same SampleDevice folder.
                panel.Sdc.ChangeLanguage("it", panel.MasterTable("it"));
                Panel.Pump();
                // The labels are translated while the user counter keeps its value.
                Assert.Equal(new[] { "Generale", "Rete", "Utenti (2)" }, panel.Tree.Nodes.Cast<TreeNode>().Select(n => n.Text).ToArray());
                Assert.Contains("Nome progetto", panel.Properties().Keys);
            }
        }
    }
}
