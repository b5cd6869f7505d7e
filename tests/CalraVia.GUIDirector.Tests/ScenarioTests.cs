using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Design;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// The scenario parameter of the sample device through the director: the scenario editor opened from the parameter
    /// on a project, its scenarios kept in the project's file, CSV export of the scenario file (the editor's stand-in),
    /// and CSV export before any scenario exists.
    /// </summary>
    [Collection("Director")]
    public class ScenarioTests : IDisposable
    {
        private readonly DirectorFixture _fixture;
        // in a folder that stays: Mono's file dialog remembers the last one (see DirectorFixture)
        private readonly string _csv = Path.Combine(Path.GetTempPath(), "scenarios-" + Guid.NewGuid().ToString("N") + ".csv");
        private readonly string _project = Path.Combine(Path.GetTempPath(), "scenarios-" + Guid.NewGuid().ToString("N") + ".xtz");

        public ScenarioTests(DirectorFixture fixture)
        {
            _fixture = fixture;
        }

        public void Dispose()
        {
            File.Delete(_csv);
            File.Delete(_project);
        }

        // the editor's file: the parameter's dir in the panel's working folder, the current project's own
        private string ScenarioFile
        {
            get { return Path.Combine(_fixture.Director.CurrentDevice.WorkingFolder, "scenarios", "tiwebscript.osj"); }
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
        public void CsvExportBeforeAnyScenario_SaysTheCollectionIsNotFound()
        {
            _fixture.Ui(() => _fixture.Director.guiMaster_NewProjectRequested(this, null));
            List<string> message = ExportCsv();

            Assert.Contains(message, t => t.Contains("no scenario collection"));
            Assert.False(File.Exists(_csv));
        }

        [Fact]
        public void ScenarioEditorOpenedFromItsParameter_ItsScenariosAreKeptInTheProjectFile()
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
            // the user's scenarios, as the editor saves them
            File.WriteAllText(ScenarioFile, "<scenarios><scenario name=\"Good night\" id=\"1\"/><scenario name=\"Away\" id=\"2\"/></scenarios>");
            _fixture.Ui(() =>
            {
                _fixture.AnswerFileDialogs(_project);
                _fixture.Director.guiMaster_SaveProjectRequested(this, true);
            });

            _fixture.Ui(() => _fixture.Director.guiMaster_NewProjectRequested(this, null));
            Assert.Equal("Not configured", _fixture.Ui(shown));

            _fixture.Ui(() => _fixture.Director.guiMaster_OpenProjectRequested(this, _project));
            Assert.Equal("Configured", _fixture.Ui(shown));
            List<string> message = ExportCsv();
            Assert.Contains(message, t => t.Contains("CSV file written"));
            Assert.Equal(new[] { "Good night;1", "Away;2" }, File.ReadAllLines(_csv));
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
