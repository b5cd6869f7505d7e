/*
 * Lifetime tag of a Folder; AppFolderManager wipes Temporary folders on init and uninit.
 */
namespace CalraVia.GUIMasterCommon
{
    public enum FolderAttributes
    {
        Temporary,
        Permanent,
        Session
    }
}
