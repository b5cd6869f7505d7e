namespace CalraVia.Core.ParametersManagement
{
    /// <summary>
    /// The parameters of a device as a protocol reads them, handed to the subscribers of a
    /// protocol manager's ParametersUpdated. Its members come with the Modbus monitoring path,
    /// which nothing in the build runs yet.
    /// </summary>
    public class ParametersTree
    {
    }
}
