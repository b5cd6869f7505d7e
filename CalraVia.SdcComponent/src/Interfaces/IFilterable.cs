using System.Collections.Generic;
using CalraVia.Core.SDCCore;

namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>
    /// A component whose items can be shown or hidden by id
    /// </summary>
    public interface IFilterable
    {
        /// <summary>
        /// Applies the statuses; true when the component must be redrawn
        /// </summary>
        bool Filter(List<GUIItemStatus> itemStatus);
    }
}
