/*
 * Base node holding an id, a view mode and a status object. It defaults to PropertyGrid mode with
 * a PGStatusInformation, which DynamicNode replaces. ResetStatus delegates to Status.Reset.
 */
using System.Windows.Forms;

namespace CalraVia.GalviVex.Model
{
    internal class Node
    {
        internal NodeViewMode Mode { get; set; }

        internal string NodeId { get; set; }

        internal StatusInformations Status { get; set; }

        internal Node()
        {
            NodeId = null;
            Mode = NodeViewMode.PropertyGrid;
            Status = new PGStatusInformation();
        }

        internal void ResetStatus()
        {
            Status.Reset();
        }
    }
}
