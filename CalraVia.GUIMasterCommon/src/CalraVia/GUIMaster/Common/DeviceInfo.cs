namespace calravia.GUIMaster.Common
{
    /// <summary>
    /// Device Information
    /// </summary>
    public class DeviceInfo
    {
        public string ProjectName { get; set; }
        /// <summary>
        /// Tipologia device
        /// </summary>
        public string DeviceType { get; set; }
        /// <summary>
        /// Mac Address
        /// </summary>
        public string MacAddress { get; set; }
        /// <summary>
        /// IP Address
        /// </summary>
        public string IPAddress { get; set; }
        /// <summary>
        /// DragAndDrop source
        /// </summary>
        public DragAndDropSender DragAndDropSender { get; set; }
    }
}
