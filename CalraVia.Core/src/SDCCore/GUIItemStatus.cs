namespace CalraVia.Core.SDCCore
{
    /// <summary>
    /// Visibility of an item (a tree node, a parameter) of the configuration panel, by id
    /// </summary>
    public class GUIItemStatus
    {
        public GUIItemStatus(string id, string description, bool isVisible)
        {
            ID = id;
            Description = description;
            IsVisible = isVisible;
        }

        public string ID { get; set; }

        public string Description { get; set; }

        public bool IsVisible { get; set; }
    }
}
