namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>
    /// Why a project is handed to the components
    /// </summary>
    public enum SetProjectXmlAction
    {
        New,
        Open,
        Update
    }
}
