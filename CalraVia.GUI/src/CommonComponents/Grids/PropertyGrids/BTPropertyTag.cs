namespace CalraVia.GUI.CommonComponents.Grids.PropertyGrids
{
    /// <summary>
    /// Tag of a property of a BTPropertyGrid: its validity state
    /// </summary>
    public class BTPropertyTag
    {
        public BTPropertyTag(PropertyStatusTags status)
        {
            Status = status;
        }

        public PropertyStatusTags Status { get; set; }
    }
}
