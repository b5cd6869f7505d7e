namespace CalraVia.Core.Validation.NodeListValidation
{
    /// <summary>
    /// Validity status of a node list, returned through the grids' CheckValidity (GalviVex, GUIMaster).
    /// The present callers only pass it on: no member is known.
    /// </summary>
    public enum NodeStatus
    {
    }
}
