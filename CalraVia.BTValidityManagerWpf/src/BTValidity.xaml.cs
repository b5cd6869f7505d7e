/*
 * WPF panel that shows the rows given to ShowRows and passes on its check box changes and double
 * clicks as events. The theme parser goes into the static BTValidatorUtility.TP, where it is
 * shared with the utility. SetText reads it to choose the flow direction and relabels the check
 * boxes with the current counts, while Refresh rebuilds the list from the stored rows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using CalraVia.BTValidityManagerWpf.Utility;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.Template.v2;

namespace CalraVia.BTValidityManagerWpf
{
    /// <summary>
    /// The validity panel (WPF): the list of validity items with their severity and owner, the errors and
    /// warnings check boxes, and a double click that asks to show an item.
    /// </summary>
    public partial class BTValidity : UserControl
    {
        #region Fields

        /// <summary>
        /// Maps an owner id to the resource key of its name. A null map from the caller becomes an
        /// empty one, so owners without an entry show an empty Owner column.
        /// </summary>
        private readonly Dictionary<int, string> _dictOwnerIdDescriptionKey;
        private List<ValidityRow> _rows = new List<ValidityRow>();
        /// <summary>
        /// Counts from the last ShowRows, both starting at 0, used only to fill the check box
        /// labels.
        /// </summary>
        private int _errorsCount;
        private int _warningsCount;

        #endregion

        #region Events

        /// <summary>
        /// Raised from the private handler below, with the WPF sender and arguments, on every
        /// change of the check box, checked or unchecked.
        /// </summary>
        public event EventHandler CheckBoxErrors_CheckedChanged;
        public event EventHandler CheckBoxWarnings_CheckedChanged;
        public event ValidityItemDoubleClickHandler validityItemDoubleClick;

        #endregion

        #region Constructors

        public BTValidity(BTThemeParser themeParser, Dictionary<int, string> dictOwnerIdDescriptionKey)
        {
            _dictOwnerIdDescriptionKey = dictOwnerIdDescriptionKey ?? new Dictionary<int, string>();
            // Set before SetText runs, because SetText reads it.
            BTValidatorUtility.TP = themeParser;
            InitializeComponent();
            SetText();
        }

        #endregion

        #region Public Methods

        public void SetText()
        {
            FlowDirection = BTValidatorUtility.TP != null && BTValidatorUtility.TP.RightToLeft ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
            // The label resource is a format string with {0} for the count, so a text such as
            // "Errors ({0})" with 3 errors gives "Errors (3)".
            uiCheckBoxErrors.Content = String.Format(BTValidatorUtility.GetString("checkBox.errors"), _errorsCount);
            uiCheckBoxWarnings.Content = String.Format(BTValidatorUtility.GetString("checkBox.warnings"), _warningsCount);
            columnSeverity.Header = BTValidatorUtility.GetString("column.severity");
            columnOwner.Header = BTValidatorUtility.GetString("column.owner");
            columnDescription.Header = BTValidatorUtility.GetString("column.description");
        }

        /// <summary>
        /// Shows the lines again, in the current language
        /// </summary>
        public void Refresh()
        {
            // Projects the rows into new anonymous items on each call and looks up the severity
            // and owner names again, so a change of language shows after Refresh. The severity key
            // is "severity." plus the enum name, for example severity.Warning.
            validityListView.ItemsSource = _rows.Select(row => new
            {
                Severity = BTValidatorUtility.GetString("severity." + row.Item.Severity),
                Owner = _dictOwnerIdDescriptionKey.ContainsKey(row.OwnerId) ? BTValidatorUtility.GetString(_dictOwnerIdDescriptionKey[row.OwnerId]) : String.Empty,
                Description = row.Item.ItemValidityDescription
            }).ToList();
        }

        #endregion

        #region Internal Methods

        internal void ShowRows(List<ValidityRow> rows, int errorsCount, int warningsCount)
        {
            // The counts are stored before SetText rebuilds the labels, and the rows before
            // Refresh projects them.
            _rows = rows;
            _errorsCount = errorsCount;
            _warningsCount = warningsCount;
            SetText();
            Refresh();
        }

        #endregion

        #region Private Methods

        private void uiCheckBoxErrors_CheckedChanged(object sender, RoutedEventArgs e)
        {
            if (CheckBoxErrors_CheckedChanged != null)
            {
                CheckBoxErrors_CheckedChanged(sender, e);
            }
        }

        private void uiCheckBoxWarnings_CheckedChanged(object sender, RoutedEventArgs e)
        {
            if (CheckBoxWarnings_CheckedChanged != null)
            {
                CheckBoxWarnings_CheckedChanged(sender, e);
            }
        }

        /// <summary>
        /// The selected index maps straight into _rows because Refresh keeps the rows in their
        /// order without filtering. The event fires only when a handler is attached and the item
        /// has RaiseDoubleClick set.
        /// </summary>
        private void validityListView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (validityListView.SelectedIndex < 0 || validityItemDoubleClick == null)
            {
                return;
            }
            ValidityItem item = _rows[validityListView.SelectedIndex].Item;
            if (item.RaiseDoubleClick)
            {
                validityItemDoubleClick(item);
            }
        }

        #endregion
    }
}
