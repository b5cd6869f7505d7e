namespace CalraVia.Core.ParametersManagement
{
    /// <summary>
    /// A parameter of a device with the value last read from it
    /// </summary>
    public class GenericParameter : GenericItem
    {
        public string Value { get; set; }
    }
}
