/*
 * Selects a group's validities by owner id and flattens validities into their items, optionally
 * filtered by severity; each method returns a new list, which is empty when the input is null.
 */
using System.Collections.Generic;
using System.Linq;

namespace CalraVia.Core.Validation.ProjectsValidity
{
    public static class ProjectValidityUtility
    {
        /// <summary>
        /// Validities of the group whose owner is one of the given ids.
        /// </summary>
        public static List<ProjectValidity> GetProjectsValidityFromIds(ProjectValidityGroup group, int[] ownerIds)
        {
            if (group == null || ownerIds == null)
                return new List<ProjectValidity>();
            // Null entries are skipped, and an owner id listed twice still yields each validity
            // once, because the group is scanned rather than the ids.
            return group.Where(pv => pv != null && ownerIds.Contains(pv.OwnerId)).ToList();
        }

        public static List<ValidityItem> GetValidityItems(List<ProjectValidity> validities)
        {
            if (validities == null)
                return new List<ValidityItem>();
            return validities.Where(pv => pv != null).SelectMany(pv => pv.Items).ToList();
        }

        public static List<ValidityItem> GetValidityItemBySeverity(List<ProjectValidity> validities, Severity severity)
        {
            return GetValidityItems(validities).Where(item => item.Severity == severity).ToList();
        }
    }
}
