/*
 * Wraps a property grid so that each grid property id, kept as text, is paired with the model id
 * of a parameter or a category. Callers can then enable, hide, lock, relabel, restyle, focus or
 * scroll to a row by model id. Four hashtables hold the pairs in both directions. The builder
 * fills them and later draws rows by looking them up, so any lookup by parameter id works only
 * once that mapping exists. Grid events are passed on: display-value requests go to
 * DisplayValuesNeeded, property buttons report the matching parameter id, and value changes get
 * extra track-bar step handling. The base data-binding and validity methods are refused.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.StaticGrid.Converter;
using CalraVia.GalviVex.StaticGrid.Validator;
using CalraVia.GalviVex.Utility;
using CalraVia.GUI.CommonComponents;
using CalraVia.GUI.CommonComponents.Grids;
using CalraVia.GUI.CommonComponents.Grids.PropertyGrids;
using VisualHint.SmartPropertyGrid;

namespace CalraVia.GalviVex.Gui.StaticGrid.PropGrid
{
    internal class PGParametersManager : BTPropertyGrid
    {
        /// <summary>
        /// Raised from OnPropertyButtonClicked with the parameter id mapped to the clicked
        /// property, so subscribers work in model ids rather than grid ids.
        /// </summary>
        internal event PropertyButtonClicked_EventHandler PropertyButtonIsClicked;
        /// <summary>
        /// Raised whenever the grid asks for the values a property should list; a subscriber can
        /// fill e.DisplayedValues.
        /// </summary>
        internal event DisplayValuesNeeded_EventHandler DisplayValuesNeeded;

        /// <summary>
        /// Grid ids of every visible parameter appended during the last draw. It is null until the
        /// builder assigns a new list, and category rows are never added to it.
        /// </summary>
        internal List<int> IdList { get; set; }

        /// <summary>
        /// propParMap and parPropMap are inverse maps between grid property id and parameter id.
        /// Keys and values are strings, so grid ids are stored as their decimal text and parsed
        /// back with int.Parse or int.TryParse.
        /// </summary>
        private Hashtable propParMap = new Hashtable();
        private Hashtable parPropMap = new Hashtable();
        /// <summary>
        /// The same two-way pairing for categories, which occupy grid rows with their own ids.
        /// </summary>
        private Hashtable propCatMap = new Hashtable();
        private Hashtable catPropMap = new Hashtable();

        /// <summary>
        /// _applyStyle gates SetPropertyFontBold; _showHelp sets whether the comment pane is shown.
        /// </summary>
        private bool _applyStyle;
        private bool _showHelp;

        internal PGParametersManager(bool applyStyle, bool showHelp)
        {
            _showHelp = showHelp;
            _applyStyle = applyStyle;
            SetCommentVisibility(_showHelp);

            this.Font = CommonConstants.GraphicsComponentsFont;
            this.Tag = "propertyGrid";
            this.Dock = DockStyle.Fill;
        }

        internal void ResetTags()
        {
            base.ResetTag();
        }

        internal bool AddPropertyParameterMapping(string idPrp, string idPar)
        {
            // Only the property id is checked for duplicates. Reusing a parameter id under a new
            // property id makes the second Hashtable.Add throw ArgumentException.
            if (propParMap.ContainsKey(idPrp)) return false;
            propParMap.Add(idPrp, idPar);
            parPropMap.Add(idPar, idPrp);
            return true;
        }

        internal bool AddCategoryParameterMapping(string idPrp, string idCat)
        {
            // Same rule as for parameters: a repeated property id returns false, while a repeated
            // category id throws from the second Add.
            if (propCatMap.ContainsKey(idPrp)) return false;
            propCatMap.Add(idPrp, idCat);
            catPropMap.Add(idCat, idPrp);
            return true;
        }

        /// <summary>
        /// Returns null for unmapped ids, including category rows; SetFirstVisibleRow relies on
        /// this to tell a parameter row from a category row.
        /// </summary>
        internal string GetIdParameter(string idPrp)
        {
            if (!propParMap.ContainsKey(idPrp)) return null;
            return (string)propParMap[idPrp];
        }

        internal string GetIdProperty(string idParameter)
        {
            if (!parPropMap.ContainsKey(idParameter)) return null;
            return (string)parPropMap[idParameter];
        }

        internal string GetIdPropertyFromCategory(string idCat)
        {
            if (!catPropMap.ContainsKey(idCat)) return null;
            return (string)catPropMap[idCat];
        }



        internal string GetIDCategory(string idPrp)
        {
            if (!propCatMap.ContainsKey(idPrp)) return null;
            return (string)propCatMap[idPrp];
        }

        /// <summary>
        /// The event is raised before the base handler runs, so values a subscriber sets on e are
        /// already in place when the base call is made.
        /// </summary>
        protected override void OnDisplayedValuesNeeded(DisplayedValuesNeededEventArgs e)
        {
            if (DisplayValuesNeeded != null)
            {
                DisplayValuesNeeded(e);
            }
            base.OnDisplayedValuesNeeded(e);
        }

        internal void EnableProperty(string propId, bool v)
        {
            // propId is the grid id as text, so non-numeric text makes int.Parse throw; an id with
            // no row is skipped by the null check.
            PropertyEnumerator pEnum = FindProperty(int.Parse(propId));
            if (pEnum != null)
            {
                EnableProperty(pEnum, v);
            }
        }

        internal void SetPropertyTag(string parameterId, BTPropertyTag tag)
        {
            int idPrp;
            // TryParse turns an unmapped parameter, for which GetIdProperty returns null, into a
            // silent no-op. The ByParameter methods below instead throw through int.Parse.
            if (int.TryParse(GetIdProperty(parameterId), out idPrp))
            {
                PropertyEnumerator pEnum = FindProperty(idPrp);
                if (pEnum != null && pEnum.Property != null)
                {
                    pEnum.Property.Tag = tag;
                }
            }
        }

        internal void SetCategoryText(string idCategory, string value)
        {
            int idPrp;
            if (int.TryParse(GetIdPropertyFromCategory(idCategory), out idPrp))
            {
                PropertyEnumerator pEnum = FindProperty(idPrp);
                if (pEnum != null && pEnum.Property != null)
                {
                    // Renames the category row itself, after the category id has been translated
                    // to the grid id it was mapped to.
                    pEnum.Property.DisplayName = value;
                }
            }
        }

        internal void EnablePropertyByParameter(string parameterId, bool v)
        {
            // Requires the parameter to be mapped: GetIdProperty otherwise returns null and
            // int.Parse(null) throws ArgumentNullException.
            PropertyEnumerator pEnum = FindProperty(int.Parse(GetIdProperty(parameterId)));
            if (pEnum != null)
            {
                EnableProperty(pEnum, v);
            }
        }

        internal void ReadonlyProperty(string propId, bool v)
        {
            PropertyEnumerator pEnum = FindProperty(int.Parse(propId));
            if (pEnum != null)
            {
                // Sets ReadOnly on the property's Value object directly, unlike EnableProperty and
                // ShowProperty, which go through grid methods.
                pEnum.Property.Value.ReadOnly = v;
            }
        }

        internal void ReadonlyPropertyByParameter(string parameterId, bool v)
        {
            PropertyEnumerator pEnum = FindProperty(int.Parse(GetIdProperty(parameterId)));
            if (pEnum != null)
            {
                pEnum.Property.Value.ReadOnly = v;
            }
        }

        internal void VisibleProperty(string propId, bool v)
        {
            PropertyEnumerator pEnum = FindProperty(int.Parse(propId));
            if (pEnum != null)
            {
                ShowProperty(pEnum, v);
            }
        }

        internal void VisiblePropertyByParameter(string parameterId, bool v)
        {
            PropertyEnumerator pEnum = FindProperty(int.Parse(GetIdProperty(parameterId)));
            if (pEnum != null)
            {
                ShowProperty(pEnum, v);
            }
        }

        public override void SetImages()
        {
            base.SetImages();
        }

        internal void EnsureVisible(string parameterId)
        {
            // Parameter ids are tried first and category ids second, so the same method restores
            // either kind of remembered row. An id found in neither map, or a non-numeric grid id,
            // leaves the scroll position unchanged.
            string idPropToEnsureVisible = GetIdProperty(parameterId);
            if (idPropToEnsureVisible == null)
            {
                idPropToEnsureVisible = GetIdPropertyFromCategory(parameterId);
            }
            if (idPropToEnsureVisible == null)
            {
                return;
            }
            int idPropertyToSetAsFirst;
            if (!int.TryParse(idPropToEnsureVisible, out idPropertyToSetAsFirst))
            {
                return;
            }
            PropertyEnumerator propertyToSetAsFirst = FindProperty(idPropertyToSetAsFirst);
            // Scrolls so that this row becomes the first one displayed.
            FirstDisplayedProperty = propertyToSetAsFirst;
        }

        protected override void OnDoubleClick(EventArgs e)
        {

            base.OnDoubleClick(e);
        }

        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            base.OnMouseDoubleClick(e);
        }

        protected override void OnPropertyButtonClicked(PropertyButtonClickedEventArgs e)
        {
            string parameterId = Convert.ToString(GetIdParameter(e.PropertyEnum.Property.Id.ToString()));
            // The base handler is not called, so the only response to a property button is this
            // event carrying the parameter id.
            if (PropertyButtonIsClicked != null)
            {
                PropertyButtonIsClicked(e, parameterId);
            }
            
        }

        protected override void OnPropertyChanged(PropertyChangedEventArgs e)
        {
            Property prop = e.PropertyEnum.Property;
            // Every property appended by the builder targets its Parameter object's Value member,
            // which is why the target instance is cast to Parameter. A property bound to anything
            // else would make the cast throw InvalidCastException.
            Parameter par = (Parameter)prop.Value.TargetInstance;
            //Trackbar: adapt the track bar step
            if (par.Type == ModelEntityType.TrackBar && par.TrackBarStep != 1)
            {
                // Only track bars with a step other than 1 take this path, for example a step of
                // 5. The step and the parameter's current value are passed to the base before the
                // general change handling runs.
                base.OnPropertyChangedForTrackbar(e, par.TrackBarStep, par.Value);
            }

            base.OnPropertyChanged(e);
            
        }

        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);
            if (GalviVexUtility.ThemeParser != null)
            {
                // The theme is reapplied after the base handler on each visibility change, but
                // only when a theme parser is set.
                GalviVexUtility.ThemeParser.ApplyTheme(this);
            }
        }

        internal void SetPropertyFontBold(int idProperty, bool bold)
        {
            // When styling is off, modified parameters are not shown in bold.
            if (!_applyStyle)
            {
                return;
            }
            PropertyEnumerator pEnum = FindProperty(idProperty);
            if (pEnum != null)
            {
                FontStyle fStyle = bold == true ? FontStyle.Bold : FontStyle.Regular;
                // The new Font is built from the current one with only the chosen style. Passing
                // false therefore resets to Regular and drops any other style flag, such as
                // italic.
                pEnum.Property.Font = new Font(pEnum.Property.Font, fStyle);
            }
        }

        internal void SetFocusOnProperty(string parameterId)
        {
            // Like the other ByParameter calls, this throws when the parameter has no mapping.
            int idProperty = int.Parse(GetIdProperty(parameterId));
            PropertyEnumerator pEnumerator = FindProperty(idProperty);
            SelectAndFocusProperty(pEnumerator, true);
        }

        internal void SetCommentVisibility(bool commentVisible)
        {
            CommentsVisibility = commentVisible;
        }

        internal void ReleaseInstance()
        {
        }

        public override void SetData(object data)
        {
            // Content is not loaded through the base data contract; rows come from the builder's
            // append calls. This method and both CheckValidity overloads refuse with
            // NotSupportedException.
            throw new NotSupportedException();
        }

        public override bool CheckValidity()
        {
            throw new NotSupportedException();
        }

        public override bool CheckValidity(ValidityCheckModes validityCheckMode, out CalraVia.Core.Validation.NodeListValidation.NodeStatus nodeStatus)
        {
            throw new NotSupportedException();
        }
    }
}
