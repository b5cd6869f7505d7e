namespace CalraVia.GUI.CommonComponents.Grids
{
    /// <summary>
    /// How a grid checks the validity of its values
    /// </summary>
    public enum ValidityCheckModes
    {
        All,
        OnlyVisible
    }
}
