/*
 * Defines an interface that exposes an invoke-required flag and the underlying Windows Forms
 * control.
 */
using System.Windows.Forms;

namespace CalraVia.GalviVex.Gui
{
    interface IGalviVexControl
    {
        bool GetInvokeRequired();
        Control GetControl();
    }
}
