namespace CalraVia.Core.ParametersManagement
{
    /// <summary>
    /// A category or a parameter of a device, known by its id
    /// </summary>
    public class GenericItem
    {
        public string Id { get; set; }
    }
}
