namespace calravia.common.babelfishreader.parse
{
    /// <summary>
    /// Type (mode) of a BabelFish project; a type the reader does not know is UNDEFINED.
    /// </summary>
    public enum PrjType
    {
        UNDEFINED = 0,
        DESIGN = 1
    }
}
