namespace CalraVia.GalviVex.Gui.DynamicGrid.Managers
{
    /// <summary>
    /// quale direzione si seleziona premendo le freccie
    /// </summary>
    internal enum RowMoveDirection
    {
        Up,
        Down
    }
}
