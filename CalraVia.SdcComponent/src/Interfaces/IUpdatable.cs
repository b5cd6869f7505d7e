using System.Collections;

namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>
    /// A component that shows values read from the device
    /// </summary>
    public interface IUpdatable
    {
        void Update(Hashtable values, bool needRedraw);
    }
}
