using System.Linq;
using System.Windows.Forms;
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
                Assert.Equal(new[] { "General", "Network", "Users (2)" }, nodes);
                var props = panel.Properties();
                Assert.Equal("Sample project", props["Project name"]);
                Assert.Equal("Italiano", props["Language"]);
                Assert.Equal("7", props["Volume"]);
            }
        }
    }
}
