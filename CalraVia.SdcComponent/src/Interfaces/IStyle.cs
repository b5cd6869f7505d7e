namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>
    /// A component whose items have styles
    /// </summary>
    public interface IStyle
    {
        void ResetStyleToDefault();
    }
}
