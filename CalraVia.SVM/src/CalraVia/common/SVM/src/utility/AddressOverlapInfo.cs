using CalraVia.SVM.Utility;

namespace calravia.common.SVM.src.utility
{
    /// <summary>
    /// Address value calculated for an item, with the identifier of the nodes it comes from.
    /// </summary>
    internal class AddressOverlapInfo
    {
        /// <summary>
        /// Address value.
        /// </summary>
        internal string Value { get; set; }

        /// <summary>
        /// Identifier of the nodes from which the address is read.
        /// </summary>
        internal NodesIdentifier NodeIdentifier { get; set; }

        /// <summary>
        /// Item identifier.
        /// </summary>
        internal string Id { get; set; }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="value">Address value.</param>
        /// <param name="id">Item identifier.</param>
        /// <param name="nid">Identifier of the nodes.</param>
        internal AddressOverlapInfo(string value, string id, NodesIdentifier nid)
        {
            Value = value;
            Id = id;
            NodeIdentifier = nid;
        }
    }
}
