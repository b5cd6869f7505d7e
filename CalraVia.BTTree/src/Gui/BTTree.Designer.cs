namespace CalraVia.BTTree.Gui
{
    /// <summary>
    /// The navigation tree's control: a TreeView filling a UserControl (the rest of the class is in BTTree.cs)
    /// </summary>
    public partial class BTTree : System.Windows.Forms.UserControl
    {
        public BTTree()
        {
            this.Name = "BTTree";
        }
    }
}
