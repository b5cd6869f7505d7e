namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Device information for the general purpose
    /// </summary>
    public class DeviceInformationBase
    {
        /// <summary>
        /// Nome in chiaro assegnato alla versione del progetto contenuto nella chiavetta o presente nel dispositivo fisico
        /// </summary>
        public string DeviceFriendlyName { get; set; }

        /// <summary>
        /// dwn_range associato alla versione del progetto/file contenuto nella chiavetta o presente nel dispositivo fisico
        /// </summary>
        public string DwnRange { get; set; }
        /// <summary>
        /// upl_range associato alla versione del progetto/file contenuto nella chiavetta o presente nel dispositivo fisico
        /// </summary>
        public string UplRange { get; set; }
        /// <summary>
        /// upd_range associato alla versione del progetto/file contenuto nella chiavetta o presente nel dispositivo fisico
        /// </summary>
        public string UpdRange { get; set; }
        /// <summary>
        /// protocol associati (uno o più) alla versione del progetto/file contenuto nella chiavetta o presente nel dispositivo fisico
        /// </summary>
        public int ProtocolInt { get; set; }
    }
}
