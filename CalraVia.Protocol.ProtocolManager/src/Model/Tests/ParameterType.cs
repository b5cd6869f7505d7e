namespace CalraVia.Protocol.ProtocolManager.Model.Tests
{
    /// <summary>
    /// How a test parameter's values are admitted: a number in a range, or one of a list of texts.
    /// </summary>
    public enum ParameterType
    {
        NumericRange,
        StringCollection
    }
}
