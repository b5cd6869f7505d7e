// Stand-in for DevComponents.DotNetBar.Office2007Form (DevComponents DotNetBar's styled form), which no
// registry serves: a plain WinForms Form.
namespace DevComponents.DotNetBar
{
    public class Office2007Form : System.Windows.Forms.Form
    {
        /// <summary>Glass frame on Vista and later: WinForms draws no glass, the value is only kept.</summary>
        public bool EnableGlass { get; set; }
    }
}
