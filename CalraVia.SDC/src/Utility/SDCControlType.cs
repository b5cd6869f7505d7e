namespace CalraVia.SDC.Utility
{
    /// <summary>
    /// Info about the control used in the SDC
    /// </summary>
    public enum SDCControlType
    {
        /// <summary>Generic component</summary>
        Unknown = 0,
        /// <summary>Curve Rendering</summary>
        BTCurveRendering = 1,
        /// <summary>Meta Address Book</summary>
        AddressBook = 2,
        /// <summary>Ring Tones List</summary>
        RingTones = 3,
        /// <summary>BT Address Book TG</summary>
        AddressBookTg = 4
    }
}
