using SecurityAccessThermoProject;

namespace CalraVia.Protocol.Providers.SecurityAccessThermoProvider
{
    public partial class SecurityAccessThermoProvider
    {
        /// <summary>
        /// Creates the driver and its serial port for one update and hooks the driver's events.
        /// </summary>
        private void createContextForUpdate()
        {
            Comm = new MSCommLib.MSCommClass();
            DRV = new MC3062xDRVClass();
            DRV.Comm = Comm;
            DRV.Notify += DRV_Notify;
            DRV.OnInsLog += DRV_OnInsLog;
        }
    }
}
