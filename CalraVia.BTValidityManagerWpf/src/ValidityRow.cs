using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.BTValidityManagerWpf
{
    /// <summary>
    /// A line of the validity panel: an item and the owner (validator, component) that produced it.
    /// </summary>
    public class ValidityRow
    {
        public ValidityRow(int ownerId, ValidityItem item)
        {
            OwnerId = ownerId;
            Item = item;
        }

        public int OwnerId { get; private set; }

        public ValidityItem Item { get; private set; }
    }
}
