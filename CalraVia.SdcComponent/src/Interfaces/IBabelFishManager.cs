namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>
    /// A component that uses the system address of the 61 key object imported from a .mhz file
    /// </summary>
    public interface IBabelFishManager
    {
        void Set61KOSysAddress(string sysAddress);

        void Reset61KOSysAddress();
    }
}
