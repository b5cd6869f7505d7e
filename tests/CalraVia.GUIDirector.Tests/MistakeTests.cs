/*
 * Opens two files that are not projects through the director: plain text, and a zip whose
 * project.xtz entry is plain text. Before that it makes a new project with a name and an extra. It
 * then checks that each open shows its own message naming the file, and that the project kept its
 * name and extra and stays unsaved. Each test instance works in its own temporary folder, which
 * Dispose deletes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Utils;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// A harmless mistake: opening a file that is not a project (not an archive, or an archive whose project is not one).
    /// The director says so and keeps the project it has, with its extras.
    /// </summary>
    [Collection("Director")]
    public class MistakeTests : IDisposable
    {
        private readonly DirectorFixture _fixture;
        private readonly string _work = Path.Combine(Path.GetTempPath(), "mistake-" + Guid.NewGuid().ToString("N"));

        public MistakeTests(DirectorFixture fixture)
        {
            _fixture = fixture;
            Directory.CreateDirectory(_work);
        }

        public void Dispose()
        {
            BTUtil.SafeDeleteDirectory(_work);
        }

        [Fact]
        public void OpeningAFileThatIsNotAProject_SaysSoAndKeepsTheProject()
        {
            string notAProject = Path.Combine(_work, "notes.txt");
            // Plain text, so the file fails to open as an archive at all.
            File.WriteAllText(notAProject, "shopping list");
            // an archive of extras whose project extra is not an archive
            string extras = Path.Combine(_work, "extras");
            Directory.CreateDirectory(extras);
            // The outer archive will unzip, but this inner project extra is text, so the failure
            // comes one level deeper.
            File.WriteAllText(Path.Combine(extras, "project.xtz"), "shopping list");
            string notAProjectInside = Path.Combine(_work, "notes.xtz");
            // Only the .xtz files of the folder go into the archive.
            BTUtil.Zip(notAProjectInside, "<EXTRA_PASSWORD>", extras, "*.xtz");
            string skin = Path.Combine(_work, "skin.xtz");
            // Only the presence of this extra after export is checked, so its content does not
            // matter.
            File.WriteAllText(skin, "skin");
            List<string> message = null, messageInside = null;

            _fixture.Ui(() =>
            {
                _fixture.Director.guiMaster_NewProjectRequested(this, null);
                _fixture.Director.CurrentDevice.SetProjectName("Kept");
                _fixture.Director.CurrentDevice.SaveExtraToExchangeFolder(new BTFileInfo(skin, null));
                // Each answer is set up just before the open that raises its message, so the two
                // message lists stay apart.
                message = _fixture.AnswerNextMessage(DialogResult.OK);
                _fixture.Director.guiMaster_OpenProjectRequested(this, notAProject);
                messageInside = _fixture.AnswerNextMessage(DialogResult.OK);
                _fixture.Director.guiMaster_OpenProjectRequested(this, notAProjectInside);
            });

            Assert.Contains(message, t => t.Contains("is not a project of this device") && t.Contains("notes.txt"));
            Assert.Contains(messageInside, t => t.Contains("is not a project of this device") && t.Contains("notes.xtz"));
            // what a save writes: the kept project's extras
            string saved = Path.Combine(_work, "saved");
            Directory.CreateDirectory(saved);
            // The export writes the project's variable extras into the folder and stands for what
            // a save would write.
            _fixture.Director.CurrentDevice.ExportVariableExtras(saved);
            Assert.True(File.Exists(Path.Combine(saved, "skin.xtz")));
            Assert.Equal("Kept", _fixture.Director.CurrentDevice.GetProjectXml().SelectSingleNode("configuratore/setup/projectName").InnerText);
            // The project was new and never written, and neither failed open changed that.
            Assert.False(_fixture.Director.CurrentDevice.IsSaved());
        }
    }
}
