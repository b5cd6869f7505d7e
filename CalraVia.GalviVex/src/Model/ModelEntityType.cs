/*
 * Lists the value types a model entity can hold, from numbers and dates to lists and editors;
 * Undefined is the default.
 */
namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Tipi di entità
    /// </summary>
    internal enum ModelEntityType
    {
        Undefined,
        Int,
        Float,
        String,
        Date,
        Time,
        DateTime,
        List,
        TagList,
        NumericList,
        PwdOpen,
        Plugin,
        NumericRange,
        EditorScenari,
        TrackBar
    }
}
