/*
 * Each non-zero style value uses its own bit, and Unknown is zero.
 */
namespace CalraVia.SDC.Manager
{
    internal enum SDCStyle
    {
        Unknown     = 0x0,  //0000
        SingleStep  = 0x1,  //0001
        Tab         = 0x2,  //0010
        Wizard      = 0x4   //0100
    }
}
