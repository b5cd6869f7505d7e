using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Managers
{
    /// <summary>
    /// Prototipo delgi eventi ricercati dal DCD manager
    /// </summary>
    internal delegate bool FormalCheckRequiredEventHandler(ModelEntity ntt,
        object value, out ValidityItem item, bool setEntityStatus);
}
