using System.Windows.Forms;
using CalraVia.GUIDirector.Localization;

namespace CalraVia.GUIDirector.Managers
{
    /// <summary>
    /// The file dialogs of the plant.
    /// </summary>
    internal static class DialogsManager
    {
        private const string plantFilter = "plantFilter";

        /// <summary>
        /// Asks where to save the plant.
        /// </summary>
        /// <param name="fileName">name proposed</param>
        /// <param name="cancel">true when the user cancelled</param>
        /// <returns>the full path chosen</returns>
        internal static string SavePlant(string fileName, out bool cancel)
        {
            using (SaveFileDialog dialog = new SaveFileDialog())
            {
                dialog.Filter = Localize.GetString(plantFilter);
                dialog.FileName = fileName;
                cancel = dialog.ShowDialog() != DialogResult.OK;
                return cancel ? null : dialog.FileName;
            }
        }

        /// <summary>
        /// Asks which plant to open.
        /// </summary>
        /// <param name="cancel">true when the user cancelled</param>
        /// <returns>the full path chosen</returns>
        internal static string OpenPlant(out bool cancel)
        {
            using (OpenFileDialog dialog = new OpenFileDialog())
            {
                dialog.Filter = Localize.GetString(plantFilter);
                cancel = dialog.ShowDialog() != DialogResult.OK;
                return cancel ? null : dialog.FileName;
            }
        }
    }
}
