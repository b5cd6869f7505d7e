namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>
    /// A component linked to another one (attribute linkedTo): the panel hands the data of one to the other
    /// and selects in the linked one the object that a validity item points to
    /// </summary>
    public interface ILinkable
    {
        int? GetLinkedComponentId();

        object GetData();

        void SetData(object data);

        void SetSelectedObject(object obj);
    }
}
