using System;
using System.IO;
using System.Xml;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.DataFlow;
using CalraVia.GUIMasterCommon;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// Exit: the user answered Yes to the save question (GUIMaster's GUIClosed with the save asked for); the director
    /// saves the project and ends the modules, the plant data and the application folders. Runs after every other test.
    /// </summary>
    [Collection("Exit")]
    public sealed class ExitTests : IDisposable
    {
        private readonly DirectorFixture _fixture;
        private readonly string _work = Path.Combine(Path.GetTempPath(), "exit-" + Guid.NewGuid().ToString("N"));

        public ExitTests(DirectorFixture fixture)
        {
            _fixture = fixture;
            Directory.CreateDirectory(_work);
        }

        public void Dispose()
        {
            BTUtil.SafeDeleteDirectory(_work);
        }

        [Fact]
        public void ExitWithSave_SavesTheProjectAndEndsTheDirector()
        {
            string file = Path.Combine(_work, "last.prj");
            string plantData = null;
            _fixture.Ui(() =>
            {
                _fixture.Director.guiMaster_NewProjectRequested(this, null);
                _fixture.Director.CurrentDevice.SetFileName(file);
                _fixture.Director.CurrentDevice.SetSavedProjectStatus();
                _fixture.Director.CurrentDevice.SetProjectName("Changed before exit");
                plantData = _fixture.Get<PlantDataFlowHelper>("_dataFlow").PlantXmlFullPath;
                Assert.True(_fixture.Director.CurrentDevice.IsModified());

                _fixture.Director.guiMaster_GUIClosed(this, true);
            });

            // the project file holds the project extra (project.xtz), which holds project.xml
            BTUtil.UnzipAll(file, "<EXTRA_PASSWORD>", Path.Combine(_work, "file"));
            BTUtil.UnzipAll(Path.Combine(_work, "file", "project.xtz"), "<EXTRA_PASSWORD>", Path.Combine(_work, "extra"));
            XmlDocument project = new XmlDocument();
            project.Load(Path.Combine(_work, "extra", "project.xml"));
            Assert.Equal("Changed before exit", project.SelectSingleNode("configuratore/setup/projectName").InnerText);

            Assert.False(Directory.Exists(Path.GetDirectoryName(plantData)));
            Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), "appParams.xml")));
        }
    }
}
