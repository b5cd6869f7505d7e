namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Classe che rappresenta un dispositivo o un segmento all'interno di modbus
    /// </summary>
    public class ModBusNode
    {
        public string Name { get; private set; }
        public string ID { get; private set; }
        public bool IsVisible { get; set; }

        /// <summary>
        /// Costruttore
        /// </summary>
        /// <param name="id">Id del dispositivo o segmento</param>
        /// <param name="name">Nome da visualizzare</param>
        /// <param name="isVisible">True se visualizzato nelle combo box</param>
        public ModBusNode(string id, string name, bool isVisible)
        {
            ID = id;
            Name = name;
            IsVisible = isVisible;
        }
    }
}
