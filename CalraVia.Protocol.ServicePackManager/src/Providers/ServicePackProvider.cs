namespace CalraVia.Protocol.ServicePackManager.Providers
{
    /// <summary>
    /// Where a service pack comes from: a zip on the file system, or a zip in the iCommpass
    /// layout (the access-control units' packs, which hold a resource and an application .mot).
    /// Both are extracted the same way; the provider that reads them looks for its own files.
    /// </summary>
    public enum ServicePackProvider
    {
        FileSystem = 0,
        ICOMMPASS = 1
    }
}
