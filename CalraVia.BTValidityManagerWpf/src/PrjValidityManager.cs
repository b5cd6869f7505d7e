using System;
using System.Collections.Generic;
using System.Linq;
using CalraVia.BTValidityManagerWpf.Utility;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.BTValidityManagerWpf
{
    /// <summary>
    /// Decides what the validity panel lists: the items of the last validation of the active owners and
    /// project, one line for each project with errors, filtered by the errors/warnings check boxes.
    /// </summary>
    internal class PrjValidityManager
    {
        #region Fields

        // object, not BTValidity: Mono (no WPF) loads the class only when its fields' types load
        private readonly object _btValidity;
        private ProjectValidityGroup _prjValidityGroup = new ProjectValidityGroup();
        private List<int> _activeOwnerIds;
        private Guid _activeGuid = Guid.Empty;
        private List<string> _projectNameWithErrors = new List<string>();
        private bool _showErrors = true;
        private bool _showWarnings = true;

        #endregion

        #region Constructors

        /// <param name="btValidity">The BTValidity panel that shows the list; null: the list is only computed</param>
        internal PrjValidityManager(object btValidity)
        {
            _btValidity = btValidity;
            Rows = new List<ValidityRow>();
        }

        #endregion

        #region Properties

        /// <summary>
        /// The lines shown, after the filters
        /// </summary>
        internal List<ValidityRow> Rows { get; private set; }

        /// <summary>
        /// Errors among the active items, shown or not
        /// </summary>
        internal int ErrorsCount { get; private set; }

        /// <summary>
        /// Warnings among the active items, shown or not
        /// </summary>
        internal int WarningsCount { get; private set; }

        #endregion

        #region Internal Methods

        internal void Update(ProjectValidityGroup prjValidityGroup)
        {
            _prjValidityGroup = prjValidityGroup ?? new ProjectValidityGroup();
            ShowItems();
        }

        internal void ResetProjectValidity()
        {
            Update(new ProjectValidityGroup());
        }

        internal void uiCheckBoxWarnings_CheckedChanged(object sender, EventArgs e)
        {
            // raised on every change of the check box, which starts checked
            _showWarnings = !_showWarnings;
            ShowItems();
        }

        internal void uiCheckBoxErrors_CheckedChanged(object sender, EventArgs e)
        {
            _showErrors = !_showErrors;
            ShowItems();
        }

        internal void SetActiveConfiguration(List<int> ownerIds, Guid guid, List<string> projectNameWithErrors)
        {
            _activeOwnerIds = ownerIds;
            _activeGuid = guid;
            _projectNameWithErrors = projectNameWithErrors ?? new List<string>();
            ShowItems();
        }

        internal void SetProjectNameWithErrors(List<string> prjNameWithErrors)
        {
            _projectNameWithErrors = prjNameWithErrors ?? new List<string>();
            ShowItems();
        }

        #endregion

        #region Private Methods

        private void ShowItems()
        {
            List<ValidityRow> active = new List<ValidityRow>();
            foreach (string projectName in _projectNameWithErrors)
            {
                active.Add(new ValidityRow(0, BTValidatorUtility.GetValidityItemForProjectNotValid(projectName)));
            }

            List<ProjectValidity> validities = _activeOwnerIds == null
                ? _prjValidityGroup.Where(pv => pv != null).ToList()
                : ProjectValidityUtility.GetProjectsValidityFromIds(_prjValidityGroup, _activeOwnerIds.ToArray());
            foreach (ProjectValidity validity in validities)
            {
                if (_activeGuid != Guid.Empty && validity.Guid != Guid.Empty && validity.Guid != _activeGuid)
                {
                    continue;
                }
                foreach (ValidityItem item in ProjectValidityUtility.GetValidityItems(new List<ProjectValidity> { validity }))
                {
                    active.Add(new ValidityRow(validity.OwnerId, item));
                }
            }

            WarningsCount = active.Count(row => IsWarning(row.Item));
            ErrorsCount = active.Count - WarningsCount;
            Rows = active.Where(row => IsWarning(row.Item) ? _showWarnings : _showErrors).ToList();

            if (_btValidity != null)
            {
                ShowRows();
            }
        }

        private static bool IsWarning(ValidityItem item)
        {
            return item.Severity == Severity.Warning;
        }

        private void ShowRows()
        {
            ((BTValidity)_btValidity).ShowRows(Rows, ErrorsCount, WarningsCount);
        }

        #endregion
    }
}
