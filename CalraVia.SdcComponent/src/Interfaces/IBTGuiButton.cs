namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>
    /// A component driven by the inner buttons of the wizard bar
    /// </summary>
    public interface IBTGuiButton
    {
        void Prev();

        void Next();

        void Up();

        void Down();

        void Copy();

        void Cut();

        void Paste();
    }
}
