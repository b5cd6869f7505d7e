namespace CalraVia.Core.FileManagement
{
    /// <summary>
    /// The description of an extra: the folder of the device it belongs to.
    /// </summary>
    public class ExtraXmlInfo
    {
        public string Dir { get; set; }
    }
}
