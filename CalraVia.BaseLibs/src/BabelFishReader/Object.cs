namespace calravia.common.babelfishreader.parse
{
    /// <summary>
    /// An object of a BabelFish project: one key object (KeyObject) of a physical item (IDItem).
    /// </summary>
    public class Object : KeyConfObjectList
    {
        #region Properties
        /// <summary>
        /// Identifier of the object in the project (an integer, as text).
        /// </summary>
        public string ObjectId { get; internal set; }

        /// <summary>
        /// Identifier of the physical item the object belongs to; the key objects of one item share it.
        /// </summary>
        public string IDItem { get; internal set; }

        /// <summary>
        /// Key object number (e.g. "61", "150", "127").
        /// </summary>
        public string KeyObject { get; internal set; }

        /// <summary>
        /// Description given by the user.
        /// </summary>
        public string UserDescription { get; internal set; }

        /// <summary>
        /// First part of the interface address.
        /// </summary>
        public string I1 { get; internal set; }

        /// <summary>
        /// Second part of the interface address.
        /// </summary>
        public string I2 { get; internal set; }
        #endregion
    }
}
