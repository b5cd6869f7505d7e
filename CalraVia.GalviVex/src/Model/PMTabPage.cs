namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Rappresenta una tabPage con il suo id, nome,
    /// order e stato di selezione.
    /// </summary>
    class PMTabPage
    {
        internal int Id { get; set; }
        internal string Name { get; set; }
        internal int Order { get; set; }

        internal bool Selected { get; set; }

        private PMTabPage()
        {
            Selected = false;
        }

        /// <summary>
        /// Mi serve l'order per permettere lo
        /// spostamento sulla griglia
        /// </summary>
        /// <param name="id"></param>
        /// <param name="name"></param>
        /// <param name="order"></param>
        internal PMTabPage(int id, string name, int order) : this()
        {
            Id = id;
            Name = name;
            Order = order;
        }
    }
}
