/*
 * Feeds project changes and validation requests into the director and its SVM, then checks what
 * reaches the user: the adopted project, its modified flag, the errors and warnings, the colours
 * and visibility of the panel's tree nodes, and the messages shown. Validation results arrive
 * asynchronously. The tests therefore either wait through _fixture.Validated with a predicate that
 * picks the wanted result, or poll the recorded message list before asserting. The Node helper
 * finds the panel's top-level tree nodes by their text, and both the colour checks and the
 * visibility checks rely on it.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SDC;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// A change in the panel (SDC ProjectModified) through the director: the project is kept, marked modified,
    /// validated by the SVM, and the results colour the panel's tree.
    /// </summary>
    [Collection("Director")]
    public class ValidationTests
    {
        private readonly DirectorFixture _fixture;

        public ValidationTests(DirectorFixture fixture)
        {
            _fixture = fixture;
        }

        /// <summary>
        /// Searches the control tree depth first for a top-level node whose text starts with the
        /// given text, and returns null when none matches.
        /// </summary>
        private static TreeNode Node(Control root, string text)
        {
            foreach (Control c in root.Controls)
            {
                TreeView tree = c as TreeView;
                // Only trees that are visible, or hidden ones holding more than one node, are
                // searched; nested nodes are not looked at.
                if (tree != null && (tree.Visible || tree.Nodes.Count > 1))
                {
                    TreeNode node = tree.Nodes.Cast<TreeNode>().FirstOrDefault(n => n.Text.StartsWith(text));
                    if (node != null)
                        return node;
                }
                TreeNode found = Node(c, text);
                if (found != null)
                    return found;
            }
            return null;
        }

        [Fact]
        public void ProjectModified_ValidatesAndTheResultsReachThePanel()
        {
            _fixture.Ui(() => _fixture.Director.guiMaster_NewProjectRequested(this, null));
            SDCManager sdc = _fixture.Get<SDCManager>("_sdc");

            // the panel's change: a fixed address without its IP address
            XmlDocument project = (XmlDocument)_fixture.Director.CurrentDevice.GetProjectXml().Clone();
            // Editing a clone leaves the current project untouched, so finding the address gone
            // afterwards shows the handler adopted the copy it was handed.
            XmlNode address = project.SelectSingleNode("configuratore/setup/ethernet/lan/addressip");
            address.ParentNode.RemoveChild(address);
            // the new project's own validation may come first
            ProjectValidity result = _fixture.Validated(() => _fixture.Ui(() => _fixture.Call("sdc_ProjectModified", sdc, 1, project)), v => v.GetErrors().Any());
            // what the director's handler hands to the panels' thread
            _fixture.Ui(() => { });

            Assert.Null(_fixture.Director.CurrentDevice.GetProjectXml().SelectSingleNode("configuratore/setup/ethernet/lan/addressip"));
            Assert.True(_fixture.Director.CurrentDevice.IsModified());
            // Exactly one error must come back, and it must be tied to the leaf that was removed.
            ValidityItem error = result.GetErrors().Single();
            Assert.Equal("configuratore/setup/ethernet/lan/addressip", error.Leaf);
            // Only the Network node turns red; General must keep another colour.
            Assert.Equal(System.Drawing.Color.Red, _fixture.Ui(() => Node(_fixture.Form, "Network").ForeColor));
            Assert.NotEqual(System.Drawing.Color.Red, _fixture.Ui(() => Node(_fixture.Form, "General").ForeColor));
        }

        [Fact]
        public void AProjectInTheDevicesOwnShape_IsValidatedByTheDevicesRules()
        {
            // the default project as the device makes it (items without the panel's ids), its actuator twice
            XmlDocument project = new XmlDocument();
            project.Load(Path.Combine(DirectorFixture.Here, "devices", "MH200N", "default_project.xml"));
            XmlNode actuators = project.SelectSingleNode("configuratore/dynamic_leaves/actuators");
            // Cloning the first actuator with all its children gives two items with the same
            // description, which must be reported as a single warning counting 2 uses.
            actuators.AppendChild(actuators.FirstChild.CloneNode(true));
            CalraVia.SVM.SVM svm = _fixture.Get<CalraVia.SVM.SVM>("_svm");

            // The predicate waits for a result that carries warnings, skipping any other
            // validation result that finishes first.
            ProjectValidity result = _fixture.Validated(() => svm.Validate(project), v => v.GetWarnings().Any());

            Assert.Contains("\"Kitchen light\" is used 2 times", result.GetWarnings().Single().ItemValidityDescription);
        }

        [Fact]
        public void AValidationThatFails_ReachesTheUserAsAMessage()
        {
            List<string> message = null;
            // The answerer is set up before the failing validation, so the message that validation
            // raises is recorded and answered OK.
            _fixture.Ui(() => { message = _fixture.AnswerNextMessage(DialogResult.OK); });

            // a project the validator cannot read: its error, raised on the validator's thread
            _fixture.Get<CalraVia.SVM.SVM>("_svm").Validate(null);

            // Polls at most 100 times, 100 ms apart, so about 10 seconds, until a message has been
            // recorded; if none comes, the assert below fails.
            for (int i = 0; i < 100 && _fixture.Ui(() => message.Count) == 0; i++)
                Thread.Sleep(100);
            Assert.Contains(_fixture.Ui(() => message.ToList()), t => t.Contains("Unable to validate the project"));
        }

        /// <summary>
        /// Builds a tree item whose IsChecked flag says whether its node is to be shown.
        /// </summary>
        private static GenericTreeItem Item(string id, string text, bool shown)
        {
            return new GenericTreeItem { LinkedItem = new GenericItem { Id = id }, Desc = text, IsChecked = shown };
        }

        [Fact]
        public void ModbusNodesVisibility_HidesAndShowsThePanelsNodes()
        {
            GenericTreeItem root = Item("general", "General", true);
            // Network is unchecked under a checked General, so the handler is expected to drop
            // only that node from the panel.
            root.Children.Add(Item("network", "Network", false));

            bool hidden;
            try
            {
                _fixture.Ui(() => _fixture.Director.guiMaster_ModBasNodesVisibilityChanged(this, new List<GenericTreeItem> { root }));
                // Captured here so the assert can run after the finally block has put the node
                // back.
                hidden = _fixture.Ui(() => Node(_fixture.Form, "Network") == null);
            }
            finally
            {
                // shown again; the tree shows it at its next drawing (the step drawn again)
                root.Children[0].IsChecked = true;
                _fixture.Ui(() =>
                {
                    _fixture.Director.guiMaster_ModBasNodesVisibilityChanged(this, new List<GenericTreeItem> { root });
                    _fixture.Get<SDCManager>("_sdc").GoToStep(0);
                });
            }

            // Both asserts run after the restore, so a failure here still leaves the panel's tree
            // with its Network node for the tests that follow.
            Assert.True(hidden);
            Assert.NotNull(_fixture.Ui(() => Node(_fixture.Form, "Network")));
        }
    }
}
