using System.Windows;

namespace CalraVia.GUIDirector.Utilities
{
    /// <summary>
    /// Costanti usate dall'applicazione GUI Director.
    /// </summary>
    public class GUIDirectorConstants
    {
        /// <summary>
        /// Password di default impostata all'avvio dell'applicazione.
        /// </summary>
        internal const string DefaultPwd = "<DEFAULT_PASSWORD>";

        /// <summary>
        /// Nome del file da utilizzare per l'upload.
        /// </summary>
        internal const string PROJECTXML_UPLOAD = "projectUpload.xml";

        /// <summary>
        /// Filtro Tutti i files presenti presenti in una cartella.
        /// </summary>
        internal const string ConfContentFilter = "*.*";

        /// <summary>
        /// Nome del contesto di configurazione MatricialDigital.
        /// </summary>
        internal const string MatricialDigitalContext = "MatricialDigital";       
    }
}
