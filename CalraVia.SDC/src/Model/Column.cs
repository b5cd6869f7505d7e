namespace CalraVia.SDC.Model
{
    /// <summary>
    /// A column of a step's layout; its id is the id the step's controls name in their columnId
    /// </summary>
    internal class Column
    {
        #region Constructors

        internal Column()
        {
        }

        internal Column(ColumnType type, int id, int width, WidthType widthType, int order)
        {
            Type = type;
            Id = id;
            Width = width;
            WType = widthType;
            Order = order;
        }

        #endregion

        #region Properties

        internal ColumnType Type { get; set; }
        internal int Id { get; set; }
        internal int Order { get; set; }
        internal int Width { get; set; }
        internal WidthType WType { get; set; }

        #endregion
    }
}
