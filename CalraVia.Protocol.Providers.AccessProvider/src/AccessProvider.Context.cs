namespace CalraVia.Protocol.Providers.AccessProvider
{
    public partial class AccessProvider
    {
        /// <summary>
        /// Creates the driver and its serial port for one update and hooks the driver's events.
        /// </summary>
        private void createContextForUpdate()
        {
            Comm = new CommStudio.SaxCommClass();
            DRV = new AccessProject.MC3062xDRVClass();
            DRV.COMM = Comm;
            DRV.Notify += DRV_Notify;
            DRV.OnInsLog += DRV_OnInsLog;
        }
    }
}
