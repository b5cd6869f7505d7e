using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using CalraVia.Core.Utils;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// A harmless mistake: opening a file that is not a project. The director says so and keeps the project it has.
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
            File.WriteAllText(notAProject, "shopping list");
            List<string> message = null;

            _fixture.Ui(() =>
            {
                _fixture.Director.guiMaster_NewProjectRequested(this, null);
                _fixture.Director.CurrentDevice.SetProjectName("Kept");
                message = _fixture.AnswerNextMessage(DialogResult.OK);
                _fixture.Director.guiMaster_OpenProjectRequested(this, notAProject);
            });

            Assert.Contains(message, t => t.Contains("is not a project of this device") && t.Contains("notes.txt"));
            Assert.Equal("Kept", _fixture.Director.CurrentDevice.GetProjectXml().SelectSingleNode("configuratore/setup/projectName").InnerText);
            Assert.False(_fixture.Director.CurrentDevice.IsSaved());
        }
    }
}
