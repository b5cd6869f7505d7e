/*
 * Three check levels; GlobalProperties stores one as an int, defaulting to All.
 */
namespace CalraVia.GUIMasterCommon
{
    public enum CheckModes
    {
        All, 
        NoCheck,
        NoCheckPlus
    };

}
