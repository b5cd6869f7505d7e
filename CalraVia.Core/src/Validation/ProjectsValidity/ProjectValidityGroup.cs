using System.Collections.Generic;

namespace CalraVia.Core.Validation.ProjectsValidity
{
    /// <summary>
    /// The validities of all owners (validator, components) for the current validation.
    /// </summary>
    public class ProjectValidityGroup : List<ProjectValidity>
    {
    }
}
