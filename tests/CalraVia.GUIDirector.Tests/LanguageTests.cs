using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIMasterCommon;
using Xunit;

namespace CalraVia.GUIDirector.Tests
{
    /// <summary>
    /// Language change through the director: the user confirms, then every module gets the new language.
    /// </summary>
    [Collection("Director")]
    public class LanguageTests
    {
        private readonly DirectorFixture _fixture;

        public LanguageTests(DirectorFixture fixture)
        {
            _fixture = fixture;
        }

        /// <summary>The validator's first result with errors for the project.</summary>
        private ProjectValidity Validate(XmlDocument project)
        {
            CalraVia.SVM.SVM svm = _fixture.Get<CalraVia.SVM.SVM>("_svm");
            ProjectValidity result = null;
            ManualResetEvent done = new ManualResetEvent(false);
            CalraVia.SVM.ValidatyItemReadyEventHandler handler = v =>
            {
                if (v.GetErrors().Any())
                {
                    result = v;
                    done.Set();
                }
            };
            svm.ValidatyItemReady += handler;
            try
            {
                svm.Validate(project);
                Assert.True(done.WaitOne(10000));
            }
            finally
            {
                svm.ValidatyItemReady -= handler;
            }
            return result;
        }

        [Fact]
        public void ChangeToItalian_ConfirmedThenEveryModuleSpeaksItalian()
        {
            bool confirmed = false;
            List<string> question = null;
            try
            {
                _fixture.Ui(() =>
                {
                    question = _fixture.AnswerNextMessage(DialogResult.Yes);
                    confirmed = _fixture.Director.guiMaster_ConfirmLanguageChangedRequested(null);
                    _fixture.Director.guiMaster_GUILanguageChanged(this, "it");
                });

                Assert.True(confirmed);
                Assert.Contains(question, t => t.Contains("CalraVia_Configurator"));
                Assert.Equal("it", AppAttributes.Language);
                Assert.Equal("it", IniFileManager.GetLanguage());
                Assert.Equal("Nuovo progetto", Localize.GetString("projectNotSaved"));

                // the validator's messages: a fixed address without its IP address
                XmlDocument project = (XmlDocument)_fixture.Director.CurrentDevice.GetProjectXml().Clone();
                XmlNode address = project.SelectSingleNode("configuratore/setup/ethernet/lan/addressip");
                address.ParentNode.RemoveChild(address);
                Assert.Contains("è necessario quando", Validate(project).GetErrors().Single().ItemValidityDescription);
            }
            finally
            {
                _fixture.Ui(() => _fixture.Director.guiMaster_GUILanguageChanged(this, "en"));
            }

            Assert.Equal("New project", Localize.GetString("projectNotSaved"));
        }
    }
}
