using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Managers
{
    /// <summary>
    /// Richiamato all'uscita dell'editor scenari, contiene le info per copiare nei parametri pertinenti le modifiche dell'editor.
    /// </summary>
    internal delegate void EditorScenarioClosedEventHandler(Parameter par);
}
