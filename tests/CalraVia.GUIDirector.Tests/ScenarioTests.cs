using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Design;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using CalraVia.Core.Utils;
using CalraVia.GUIMasterCommon;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// The scenario parameter of the sample device through the director: the scenario editor opened from the parameter,
    /// CSV export of the scenario file (the editor's stand-in), and CSV export before any scenario exists.
    /// </summary>
    [Collection("Director")]
    public class ScenarioTests : IDisposable
    {
        private readonly DirectorFixture _fixture;
        // in a folder that stays: Mono's file dialog remembers the last one (see DirectorFixture)
        private readonly string _csv = Path.Combine(Path.GetTempPath(), "scenarios-" + Guid.NewGuid().ToString("N") + ".csv");

        // the editor's file: the parameter's dir in the panel's working folder
        private readonly string _scenarios = Path.Combine(AppFolderManager.GetFolder(FolderTypes.TemporaryFolder), "scenarios");

        public ScenarioTests(DirectorFixture fixture)
        {
            _fixture = fixture;
            BTUtil.SafeDeleteDirectory(_scenarios);
        }

        public void Dispose()
        {
            BTUtil.SafeDeleteDirectory(_scenarios);
            File.Delete(_csv);
        }

        private List<string> ExportCsv()
        {
            List<string> message = null;
            _fixture.Ui(() =>
            {
                _fixture.AnswerFileDialogs(_csv);
                message = _fixture.AnswerNextMessage(DialogResult.OK);
                _fixture.Director.guiMaster_CSVExportRequested(this, Path.GetTempPath());
            });
            return message;
        }

        private static IEnumerable<GridItem> Rows(GridItem item)
        {
            return new[] { item }.Concat(item.GridItems.Cast<GridItem>().SelectMany(Rows));
        }

        [Fact]
        public void CsvExport_WritesTheCsvFromTheScenarioFile()
        {
            Directory.CreateDirectory(_scenarios);
            File.WriteAllText(Path.Combine(_scenarios, "tiwebscript.osj"), "<scenarios><scenario name=\"Good night\" id=\"1\"/><scenario name=\"Away\" id=\"2\"/></scenarios>");

            List<string> message = ExportCsv();

            Assert.Contains(message, t => t.Contains("CSV file written"));
            Assert.Equal(new[] { "Good night;1", "Away;2" }, File.ReadAllLines(_csv));
        }

        [Fact]
        public void CsvExportBeforeAnyScenario_SaysTheCollectionIsNotFound()
        {
            List<string> message = ExportCsv();

            Assert.Contains(message, t => t.Contains("no scenario collection"));
            Assert.False(File.Exists(_csv));
        }

        [Fact]
        public void ScenarioEditorOpenedFromItsParameter_LeavesItConfigured()
        {
            Func<GridItem> row = () =>
            {
                GridItem root = FindGrid(_fixture.Form).SelectedGridItem;
                while (root.Parent != null)
                    root = root.Parent;
                return Rows(root).First(r => r.GridItemType == GridItemType.Property && r.Label == "Scenarios");
            };
            Func<string> shown = () => row().PropertyDescriptor.Converter.ConvertToString(row().PropertyDescriptor.GetValue(null));

            _fixture.Ui(() => _fixture.Director.guiMaster_NewProjectRequested(this, null));
            Assert.Equal("Not configured", _fixture.Ui(shown));

            // the parameter's button, as the grid's editor clicks it
            _fixture.Ui(() =>
            {
                GridItem scenarios = row();
                ((UITypeEditor)scenarios.PropertyDescriptor.GetEditor(typeof(UITypeEditor))).EditValue((ITypeDescriptorContext)scenarios, null, scenarios.Value);
            });

            Assert.Equal("Configured", _fixture.Ui(shown));
            Assert.True(File.Exists(Path.Combine(_scenarios, "tiwebscript.osj")));
        }

        private static PropertyGrid FindGrid(Control parent)
        {
            foreach (Control c in parent.Controls)
            {
                PropertyGrid grid = c as PropertyGrid ?? FindGrid(c);
                if (grid != null)
                    return grid;
            }
            return null;
        }
    }
}
