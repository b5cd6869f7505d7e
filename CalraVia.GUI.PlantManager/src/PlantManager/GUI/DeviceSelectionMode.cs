namespace CalraVia.GUI.PlantManager.GUI
{
    /// <summary>
    /// How many devices are selected in the plant manager (the plant menu is enabled from it).
    /// </summary>
    public enum DeviceSelectionMode
    {
        None = 0,
        Single = 1,
        Multiple = 2
    }
}
