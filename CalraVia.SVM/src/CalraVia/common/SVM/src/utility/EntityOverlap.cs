using System.Collections.Generic;
using CalraVia.SVM.Utility;

namespace calravia.common.SVM.src.utility
{
    /// <summary>
    /// Overlapped addresses of an entity.
    /// </summary>
    internal struct EntityOverlap
    {
        /// <summary>
        /// Entity identifier.
        /// </summary>
        internal string EntityId { get; set; }

        /// <summary>
        /// Identifier of the nodes.
        /// </summary>
        internal NodesIdentifier NodeIdentifier { get; set; }

        /// <summary>
        /// Overlapped addresses.
        /// </summary>
        internal List<int> OverlappedAddresses { get; set; }
    }
}
