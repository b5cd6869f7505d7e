/*
 * Names two BabelFish import styles; Unknown takes the default value zero.
 */
namespace CalraVia.GUIDirector.BabelFishDataImport
{
    internal enum BabelFishStyle
    {
        Unknown = 0,
        BMNE500 = 1,
        MH200N = 2
    }
}
