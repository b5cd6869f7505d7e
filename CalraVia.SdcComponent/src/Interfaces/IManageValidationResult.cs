using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>
    /// A component that shows validation results
    /// </summary>
    public interface IManageValidationResult
    {
        /// <summary>
        /// Shows the item; returns the object to select in the linked component
        /// </summary>
        object ValidityItemDoubleClicked(ValidityItem item);

        void ValidationPerformed(ProjectValidityGroup projectValidityGroup, bool updateGraphic);
    }
}
