using System;
using System.Windows.Forms;
using calravia.GUIMaster;
using calravia.GUIMaster.Utilities;

namespace CalraVia.GUIMaster.Managers.LanguagesMenu
{
    /// <summary>
    /// Menu of the application languages (appParams appLanguages): a click on a language asks the user
    /// to confirm, changes the language and relabels the main form.
    /// </summary>
    internal class LanguagesMenuItem : ToolStripMenuItem
    {
        private readonly Action _relabel;

        internal LanguagesMenuItem(Form mainForm, Action relabel)
        {
            _relabel = relabel;
            foreach (string language in AppAttributes.AppLanguages.Split(','))
            {
                string code = language.Trim();
                ToolStripMenuItem item = new ToolStripMenuItem { Name = code, Tag = code };
                item.Click += (s, e) => ChangeLanguage(code, mainForm);
                DropDownItems.Add(item);
            }
        }

        /// <summary>
        /// Language names in the current language, the one in use checked
        /// </summary>
        internal void SetText()
        {
            Text = GenericUtilities.GetString("mainForm.menu.languages");
            foreach (ToolStripMenuItem item in DropDownItems)
            {
                string code = (string)item.Tag;
                item.Text = GenericUtilities.GetLanguageNameFromCode(code);
                item.Checked = code == GenericUtilities.AppLanguage;
            }
        }

        private void ChangeLanguage(string languageCode, Form mainForm)
        {
            if (languageCode == GenericUtilities.AppLanguage)
                return;
            if (!AppHelper.Controller.UserConfirmLanguageChange(languageCode))
                return;
            AppHelper.Controller.SetLanguage(languageCode, mainForm);
            // the texts follow the language now in use, also when the application refused the change
            _relabel();
        }
    }
}
