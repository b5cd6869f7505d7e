/*
 * Builds and redraws the parameter grid from the model. Build gives every category and every
 * parameter a fresh grid id from NewId and records each pair in the manager.
 * DrawGridBasedOnSelectedNodeId later clears the grid and appends one node's visible root
 * categories, their parameters and one level of child categories, reusing those ids. Each
 * parameter row gets a validator, read-only, enabled and status settings, an editor chosen by
 * type, and bold text when modified. SetFirstVisibleRow records the model id of the top row so the
 * next draw can scroll back to it, after which the saved ids are cleared.
 */
using System;
using System.Collections.Generic;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;
using VisualHint.SmartPropertyGrid;
using CalraVia.GalviVex.StaticGrid.Converter;
using CalraVia.GalviVex.StaticGrid.Validator;
using System.Windows.Forms;
using CalraVia.GalviVex.Localization;
using CalraVia.GUI.CommonComponents.Grids.PropertyGrids;
using System.ComponentModel;

namespace CalraVia.GalviVex.StaticGrid.Builder
{
    class PGParamsMgrBuilder
    {
        /// <summary>
        /// Model ids of the top displayed row, saved by SetFirstVisibleRow. They are static, so
        /// every grid drawn by this builder shares them; if both are set, the parameter id wins.
        /// </summary>
        private static string selectedParameter;

        private static string selectedCategory;

        internal static void Build(PGParametersManager pg, Entities model)
        {
            // Nothing is mapped when either argument is null.
            if (pg == null || model == null)
            {
                return;
            }

            //Categories
            model.GetAllCategories().ForEach(delegate(Category c)
            {
                // Categories are mapped before parameters and the bool result is ignored. A
                // repeated model id throws from the manager's reverse-map Add.
                pg.AddCategoryParameterMapping(pg.NewId().ToString(), c.Id);
            });


            //Parameters
            model.GetAllParameters().ForEach(delegate(Parameter p)
            {
                pg.AddPropertyParameterMapping(pg.NewId().ToString(), p.Id);
            });
        }

        private static void CreateCategoryMappings(Category c, PGParametersManager pg)
        {
            int id = pg.NewId();
            pg.AddCategoryParameterMapping(id.ToString(), c.Id);
        }

        private static void AppendParameterMappings(Parameter p, PGParametersManager pg)
        {
            int id = pg.NewId();
            pg.AddPropertyParameterMapping(id.ToString(), p.Id);
        }

        internal static void PopulateValue(PGParametersManager pg, DisplayedValuesNeededEventArgs e, Entities model)
        {
            string[] list = null;
            // Only grid ids of parameters appended in the last draw are served; categories and any
            // other id get a null list. For a parameter whose List holds items with Text "Low" and
            // "High", DisplayedValues becomes {"Low", "High"} in list order.
            if (pg.IdList.Contains(e.PropertyEnum.Property.Id))
            {
                string idProperty = e.PropertyEnum.Property.Id.ToString();
                List<ListItem> items = model.GetParameter(pg.GetIdParameter(idProperty)).List;
                list = new string[items.Count];
                for (int i = 0; i < items.Count; i++)
                {
                    list[i] = items[i].Text;
                }
            }
            e.DisplayedValues = list;
        }

        internal static void DrawGridBasedOnSelectedNodeId(PGParametersManager pg, Entities model, string nodeId)
        {
            if (pg == null || model == null)
            {
                return;
            }

            //clear grid
            pg.Clear();
            // Grid rows are cleared but the id mappings are kept, so each redraw gives a parameter
            // the same grid id. IdList starts empty and is refilled as parameters are appended.
            pg.IdList = new List<int>();

            //retrieve the categories that belong to the selected node from the model
            List<Category> categories = model.GetRootCategoriesByNodeId(nodeId);

            //append the root categories and their children to the property grid
            AppendRootCategories(pg, categories);

            //select the property that was selected before the grid refreshing
            if (selectedParameter != null)
            {
                // The parameter id takes priority when both were saved.
                pg.EnsureVisible(selectedParameter);
            }
            else if (selectedCategory != null)
            {
                pg.EnsureVisible(selectedCategory);
            }
            
            // The saved ids are cleared after use, so a saved row is restored only once. A later
            // draw without a new SetFirstVisibleRow keeps the default scroll position.
            ResetFirstVisibleRow();
        }

        private static void AppendRootCategories(PGParametersManager pgItem, List<Category> rootCategories)
        {
            foreach (Category c in rootCategories)
            {
                // Every root category, visible or not, must have been mapped by Build, because the
                // id is parsed before the visibility check. A missing mapping makes
                // int.Parse(null) throw ArgumentNullException.
                int idCategory = int.Parse(pgItem.GetIdPropertyFromCategory(c.Id));
                if (c.Visible)
                {
                    PropertyEnumerator catEnum = pgItem.AppendRootCategory(idCategory, c.GetDescription());
                    catEnum.Property.Comment = c.GetComment();
                    pgItem.PropList.Add(catEnum);
                    // Parameters are appended before child categories, so a category's own
                    // parameters appear above its subcategories. Only one level of child
                    // categories is drawn, because AppendChildCategories does not recurse.
                    AppendParameters(pgItem, c.GetSortedChildParameters(), catEnum);
                    AppendChildCategories(pgItem, c.GetSortedChildCategories(), catEnum);
                }
            }
        }

        private static void AppendParameters(PGParametersManager pg, List<Parameter> pars, PropertyEnumerator catEnum)
        {
            foreach (Parameter p in pars)
            {
                if (p.Visible)
                {
                    // Same mapping precondition as for categories, but only visible parameters are
                    // parsed.
                    int id = int.Parse(pg.GetIdProperty(p.Id));
                    pg.IdList.Add(id);
                    // The row edits the Value member of the Parameter object itself, which lets
                    // OnPropertyChanged cast the target instance back to Parameter.
                    PropertyEnumerator ppRoot = pg.AppendProperty(catEnum, id, p.GetDescription(), p, "Value", p.GetComment());
                    pg.PropList.Add(ppRoot);

                    ppRoot.Property.Value.Validator = new BTParamsMgrValidator(pg, ppRoot, p);

                    if (p.ReadOnly)
                    {
                        // These calls go through the manager by parameter id, which maps back to
                        // the grid id just used.
                        pg.ReadonlyPropertyByParameter(p.Id, true);
                    }

                    if (!p.Enabled)
                    {
                        pg.EnablePropertyByParameter(p.Id, false);
                    }

                    // Every parameter row gets exactly one status tag; the null tag covers every
                    // status other than Error and Warning.
                    if (p.ParameterStatus == EntityStatus.Error)
                    {
                        ppRoot.Property.Tag = new BTPropertyTag(PropertyStatusTags.status_wrong);
                    }
                    else if (p.ParameterStatus == EntityStatus.Warning)
                    {
                        ppRoot.Property.Tag = new BTPropertyTag(PropertyStatusTags.status_warning);
                    }
                    else
                    {
                        ppRoot.Property.Tag = new BTPropertyTag(PropertyStatusTags.status_null);
                    }

                    // The editor feel is picked by type from feels registered under these names.
                    // Types not listed keep the grid's default editor.
                    if (p.Type == ModelEntityType.List || p.Type == ModelEntityType.TagList ||
                        p.Type == ModelEntityType.NumericList)
                    {
                        ppRoot.Property.Feel = pg.GetRegisteredFeel("list");
                    }
                    else if (p.Type == ModelEntityType.Plugin || p.Type == ModelEntityType.EditorScenari)
                    {
                        ppRoot.Property.Feel = pg.GetRegisteredFeel("button");
                    }
                    else if (p.Type == ModelEntityType.Date)
                    {
                        ppRoot.Property.Feel = pg.GetRegisteredFeel("datetime");
                    }
                    else if (p.Type == ModelEntityType.TrackBar)
                    {
                        // For track bars, this min/max validator replaces the BTParamsMgrValidator
                        // set above, so the type and regex checks do not run for them. The
                        // converter passed in handles the ratio and the percent text.
                        BTPropertyValidatorMinMax validator = new BTPropertyValidatorMinMax(p.TrackBarMin, p.TrackBarMax, new ParamsMgrConverter(), p, ppRoot.Property);
                        ppRoot.Property.Value.Validator = validator;
                        ppRoot.Property.Feel = pg.GetRegisteredFeel("trackbar");
                    }
                    else if (p.Type == ModelEntityType.Int)
                    {
                        ppRoot.Property.Feel = pg.GetRegisteredFeel("maskededit");
                        PropertyMaskedEditLook exMask = new PropertyMaskedEditLook("99999999999999999", ' ');
                        ppRoot.Property.Look = exMask;
                    }

                    if (p.Modified)
                    {
                        // Bold only takes effect when the manager was created with applyStyle
                        // true.
                        pg.SetPropertyFontBold(id, true);
                    }
                }
            }
        }

        private static void AppendChildCategories(PGParametersManager pg, List<Category> childCategories, PropertyEnumerator rootEnum)
        {
            foreach (Category subCat in childCategories)
            {
                if (subCat.Visible)
                {
                    int idCategoryChilds = int.Parse(pg.GetIdPropertyFromCategory(subCat.Id));
                    PropertyEnumerator catChildsEnum = pg.AppendSubCategory(rootEnum, idCategoryChilds, subCat.GetDescription());
                    catChildsEnum.Property.Comment = subCat.GetComment();
                    pg.PropList.Add(catChildsEnum);
                    AppendParameters(pg, subCat.GetSortedChildParameters(), catChildsEnum);
                }
            }
        }

        private static void ResetFirstVisibleRow()
        {
            selectedParameter = null;
            selectedCategory = null;
        }

        internal static void SetFirstVisibleRow(PGParametersManager pg)
        {
            // Call this before redrawing, since the draw clears the grid and its current top row
            // with it.
            PropertyEnumerator selectedPropEnum = pg.FirstDisplayedProperty;

            if (selectedPropEnum == null || selectedPropEnum.Property == null)
            {
                return;
            }

            string selectedPropId = selectedPropEnum.Property.Id.ToString();

            // Both lookups run; a parameter row leaves selectedCategory null and a category row
            // leaves selectedParameter null.
            selectedParameter = pg.GetIdParameter(selectedPropId);
            selectedCategory = pg.GetIDCategory(selectedPropId);
        }
    }
}
