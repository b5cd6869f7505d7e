namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Define the guimaster visual mode
    /// </summary>
    public enum GuiMasterVisualMode
    {
        // The mode is not defined yet
        Undefined = -1,

        // No child to the main window
        Nothing = 0,

        // The sdc visual mode
        Sdc = 1,

        // The Project & plant manager visual mode
        ProjectAndPlantManager = 2,

        // Names used by the director and the GUIMaster
        Modult = Sdc,
        NoDevice = Nothing,
        HP050 = ProjectAndPlantManager,
        PPMananger = ProjectAndPlantManager
    }
}
