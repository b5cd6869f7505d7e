/*
 * Drives a language change through the director's handlers on the fixture's UI thread, answering
 * the confirmation with Yes, then checks that Italian reaches the application attributes, the ini
 * file, the localized strings and the validator's messages. The finally block switches back to
 * English even when an assertion fails, so the other tests in the Director collection still see
 * English texts. The last assertion checks that this switch back took effect.
 */
using System.Collections.Generic;
using System.Linq;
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

        [Fact]
        public void ChangeToItalian_ConfirmedThenEveryModuleSpeaksItalian()
        {
            // Both values are set inside the lambda and read after the Ui call returns.
            bool confirmed = false;
            List<string> question = null;
            try
            {
                _fixture.Ui(() =>
                {
                    // This is set up before the confirmation call, whose message box it answers
                    // with Yes. The returned list carries the texts of that message for the checks
                    // below.
                    question = _fixture.AnswerNextMessage(DialogResult.Yes);
                    // The return value is the user's answer. The language is only applied
                    // afterwards by the GUILanguageChanged call.
                    confirmed = _fixture.Director.guiMaster_ConfirmLanguageChangedRequested(null);
                    _fixture.Director.guiMaster_GUILanguageChanged(this, "it");
                });

                Assert.True(confirmed);
                Assert.Contains(question, t => t.Contains("CalraVia_Configurator"));
                Assert.Contains(question, t => t.Contains("change the language"));
                Assert.Equal("it", AppAttributes.Language);
                Assert.Equal("it", IniFileManager.GetLanguage());
                // The key projectNotSaved is the untitled project's name, and it is looked up
                // again after the switch back.
                Assert.Equal("Nuovo progetto", Localize.GetString("projectNotSaved"));

                // the validator's messages, naming the setting as before the change: a key object's address out of range
                _fixture.Ui(() => _fixture.Director.guiMaster_NewProjectRequested(this, null));
                XmlDocument project = (XmlDocument)_fixture.Director.CurrentDevice.GetProjectXml().Clone();
                // Only a clone is edited, so the director's project stays valid. Per the expected
                // message, 3199 lies outside the allowed 1 to 255.
                project.SelectSingleNode("configuratore/setup/keyobjects/ko1/sysaddress").InnerText = "3199";
                CalraVia.SVM.SVM svm = _fixture.Get<CalraVia.SVM.SVM>("_svm");
                // The validation is given a condition on its result, here at least one error. The
                // result is used once that condition holds.
                ProjectValidity result = _fixture.Validated(() => svm.Validate(project), v => v.GetErrors().Any());
                // Single also proves the bad address is the only error found.
                Assert.Equal("configuratore/setup/keyobjects/ko1/sysaddress vale 3199, deve stare tra 1 e 255", result.GetErrors().Single().ItemValidityDescription);
            }
            finally
            {
                // This runs even after a failed assertion, so later tests are not left in Italian.
                _fixture.Ui(() => _fixture.Director.guiMaster_GUILanguageChanged(this, "en"));
            }

            Assert.Equal("New project", Localize.GetString("projectNotSaved"));
        }
    }
}
