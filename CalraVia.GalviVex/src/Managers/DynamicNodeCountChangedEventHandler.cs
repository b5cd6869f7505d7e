namespace CalraVia.GalviVex.Managers
{
    /// <summary>
    /// Delegate interno usato per aggiornare la collection del controllo principale GalviVex
    /// </summary>
    internal delegate void DynamicNodeCountChangedEventHandlerInternal(string nodeId, int count, bool isModified);
}
