/*
 * Helpers for the dynamic grid. They map grid rows back to the model and build columns from cell
 * models. Each row keeps its GridEntity in a hidden "dynamic_entity" cell, and a cell model comes
 * from that entity by column key. The methods taking out parameters wrap the throwing lookups and
 * report failure as false. CreateColumn sets the caption, edit style, value list and width from a
 * GridCellEntityModel. Two lookups based on the "dynamic_entity_id" cell are marked obsolete with
 * error set, so code that calls them does not compile.
 */
using System;
using System.Collections.Generic;
using Janus.Windows.GridEX;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Parser;
using CalraVia.Core.Exceptions;
using CalraVia.GalviVex.Localization;

namespace CalraVia.GalviVex.Gui.DynamicGrid
{
    internal static class DynamicGridUtility
    {


        internal static GridCellEntity GetCellEntity(GridEXRow row, GridEXColumn column)
        {
            return GetGridEntity(row).GetEntityByColumnKey(column.Key);
        }

        internal static GridEntity GetGridEntity(GridEXRow row)
        {
            // The as cast yields null instead of throwing when the cell holds something other than
            // a GridEntity.
            return row.Cells["dynamic_entity"].Value as GridEntity;
        }

        /// <summary>
        /// Returns true whenever the lookup does not throw, so a row whose cell holds no GridEntity
        /// still returns true with a null entity.
        /// </summary>
        internal static bool GetGridEntity(GridEXRow row, out GridEntity entity)
        {
            try
            {
                entity = GetGridEntity(row);
                return true;
            }
            catch
            {
                entity = null;
                return false;
            }
        }

        internal static int GetGridEntityId(GridEXRow row)
        {
            return GetGridEntity(row).Id;
        }

        /// <summary>
        /// A missing cell or a null entity makes the inner call throw. That case becomes false with
        /// entityId -1.
        /// </summary>
        internal static bool GetGridEntityId(GridEXRow row, out int entityId)
        {
            try
            {
                entityId = GetGridEntityId(row);
                return true;
            }
            catch
            {
                entityId = -1;
                return false;
            }
        }

        /// <summary>
        /// Integer, float and string columns use a text box. List types use a multi-column combo
        /// with text values. Plugins use a text box with an ellipsis button shown on mouse-over.
        /// Other types keep the column defaults.
        /// </summary>
        private static void SetColumnFormatFromType(ModelEntityType type, GridEXColumn gridExColumn)
        {
            switch (type)
            {
                case ModelEntityType.Int:
                case ModelEntityType.Float:
                case ModelEntityType.String:
            gridExColumn.EditType = EditType.TextBox;
                    break;
                case ModelEntityType.List:
                case ModelEntityType.TagList:
                case ModelEntityType.NumericList:
                    gridExColumn.EditType = EditType.MultiColumnCombo;
                    gridExColumn.ColumnType = ColumnType.Text;
                    break;
                case ModelEntityType.Plugin:
                    gridExColumn.EditType = EditType.TextBoxWithEllipsisButton;
                    gridExColumn.ButtonStyle = ButtonStyle.Ellipsis;
                    gridExColumn.ButtonDisplayMode = CellButtonDisplayMode.MouseOver;
                    break;
            }
        }

        internal static GridEXColumn CreateColumn(GridCellEntityModel model)
        {
            // The column key comes from the cell model, and GetCellEntity later uses the same key
            // to find the cell.
            GridEXColumn gridExColumn = new GridEXColumn(model.ColumnKey);
            gridExColumn.Caption = model.GetDescription();
            //Formattazione ...
            SetColumnFormatFromType(model.Type, gridExColumn);
            AddListValues(gridExColumn, model);
            gridExColumn.Width = model.ColumnWidth;
            return gridExColumn;
        }

        /// <summary>
        /// Fills the value list of the column when the model is a list type
        /// </summary>
        private static void AddListValues(GridEXColumn column, GridCellEntityModel columnModel)
        {
            // Only the three list types get a value list. Each item keeps its value, display text
            // and image.
            if (columnModel.Type == ModelEntityType.TagList
                || columnModel.Type == ModelEntityType.List
                || columnModel.Type == ModelEntityType.NumericList)
            {
                column.HasValueList = true;
                foreach (ListItem item in columnModel.List)
                    column.ValueList.Add(new GridEXValueListItem(item.Value, item.Text, item.Image));
            }
        }

        /// <summary>
        /// True only for the combo editors, calendar and multi-column, which handle double-clicks
        /// themselves.
        /// </summary>
        internal static bool DoesEditTypeManageDoubleClick(EditType editType)
        {
            switch(editType)
            {
                case EditType.CalendarCombo:
                case EditType.MultiColumnCombo:
                    return true;
                default:
                    return false;
            }
        }

        internal static List<GridEXRow> GetRowsFromItemCollection(
            GridEXSelectedItemCollection itemCollection)
        {
            try
            {
                List<GridEXRow> rlist = new List<GridEXRow>();
                foreach (GridEXSelectedItem item in itemCollection)
                    if (item.RowType == RowType.Record && item.Position >= 0)
                        rlist.Add(item.GetRow());
                return rlist;
            }
            catch
            {
                // On any exception the result is an empty list, not the rows collected so far.
                return new List<GridEXRow>();
            }
        }

        internal static List<GridEntity> GetEntitiesFromRows(
            List<GridEXRow> rows)
        {
            List<GridEntity> rlist = new List<GridEntity>();
            // Rows whose lookup throws are skipped silently, and the rest keep their order.
            rows.ForEach(row => { GridEntity ntt = null; if (GetGridEntity(row, out ntt)) rlist.Add(ntt); });
            return rlist;
        }

        /// <summary>
        /// Finds the row's id through the obsolete id-cell parser, then asks the given node for
        /// that entity. Returns false when either step fails.
        /// </summary>
        [Obsolete("Use static bool GetGridEntity(GridExRow, GridEntity)", true)]
        internal static bool GetGridEntity(GridEXRow row, DynamicNode theNode, out GridEntity ntt)
        {
            ntt = null;
            int entityId;
            if (!GetDynamicEntityIdFromRow(row, out entityId)) return false;
            ntt = theNode.GetEntity(entityId);
            return ntt != null;
        }



        [Obsolete("Use static bool GetGridEntityId", true)]
        internal static bool GetDynamicEntityIdFromRow(
            GridEXRow row, 
            out Int32 entityId) 
        {
            // The early returns leave entityId at -1. A failed TryParse sets it to 0.
            entityId = -1;

            if (row == null) 
                return false;

            // Only record rows carry an entity id.
            if( row.RowType != Janus.Windows.GridEX.RowType.Record )
                return false;

            GridEXCell cell = row.Cells["dynamic_entity_id"];
            if (cell == null) 
                return false;

            if (cell.Value == null) 
                return false;


            // The cell value is parsed from its string form, so a value such as "12" gives 12.
            if( !Int32.TryParse(cell.Value.ToString(),out entityId) )
                return false;
            return true;
        }
    }
}
