namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>
    /// A component that shows that the program is busy
    /// </summary>
    public interface IWaiting
    {
        void StartWait();

        void StopWait();
    }
}
