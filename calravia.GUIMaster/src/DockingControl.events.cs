namespace calravia.GUIMaster
{
    #region Events Definition

    public delegate void GUIClosedEventHandler(object sender, bool isSaveRequested);
    /// <summary>
    /// Gestione Evento di interrogazione sull'utente
    /// </summary>
    public delegate bool GUIAskUserEventHandler(object param);
    // Gestione Evento di cambio lingua selezionata
    public delegate bool GUILanguageChangedEventHandler(object sender, string languageCode);

    /// <summary>
    /// Gestione Evento comando per applicazione
    /// </summary>
    public delegate void GUICommandEventHandler(object sender, object param);

    // Gestione Evento di abilitazione/disabilitazione nodi visibilità laterale
    public delegate void GUIModBasNodesVisibilityEventHandler(object sender, System.Collections.Generic.List<CalraVia.Core.ParametersManagement.GenericTreeItem> nodes);

    /// <summary>
    /// Handler per la gestione del pin/unpin dei pannelli della GUIMaster
    /// </summary>
    /// <param name="pane"></param>
    /// <param name="isPinned"></param>
    public delegate void OnPanePinChangedHandler(GUIMasterPanes pane, bool isPinned);

    #endregion
}
