/*
 * Device-adding modes; Import, AddDevice and DragDrop each use a separate bit, Unknown is -1.
 */
namespace CalraVia.GUIDirector
{
    internal enum AddDeviceMode
    {
        Unknown = -1,
        Import = 0x1,
        AddDevice = 0x2,
        DragDrop = 0x4
    }
}
