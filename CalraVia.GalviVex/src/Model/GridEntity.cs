/*
 * Represents one row of a grid as a list of cells built from a row model, optionally filled from
 * an XML item node. The model constructor creates one cell per column model, tags each cell with
 * the row's type and node id, and sets plugin values. The XML constructor then reads each cell's
 * value from its relative leaf path. Rows sort by Order and are equal when Id, NodeId and
 * EntityTypeId all match.
 */
using System;
using System.Collections.Generic;
using CalraVia.GalviVex.Model;
using System.Xml;

using CalraVia.Core;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.Plugins.Common.Reflection;
using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;
using CalraVia.GalviVex.Utility;
using CalraVia.GalviVex.Managers;
using CalraVia.Core.Exceptions;
using System.Linq;

namespace CalraVia.GalviVex.Model
{
	#region GridEntity

	internal class GridEntity
	{
		internal int Id /*IdParentEntity*/ { get; set; }
		internal int Order { get; set; }
		internal int TabPageId { get; set; }
		internal List<GridCellEntity> Entities { get; set; }
		internal string EntityTypeId { get; set; }
		internal string NodeId { get; set; }


		/// <summary>
		/// Defaults of -1 and empty strings hold only until a public constructor overwrites the
		/// type, node and id.
		/// </summary>
		private GridEntity(int order)
		{
			Order = order;
			TabPageId = -1;
			Id = -1;
			EntityTypeId = string.Empty;
			NodeId = string.Empty;
			Entities = new List<GridCellEntity>();
		}

		internal GridEntity(GridEntityModel entityModel, int order, int id) : this(order)
		{
			EntityTypeId = entityModel.Id;
			NodeId = entityModel.NodeId;
			Id = id;

			foreach (GridCellEntityModel colModel in entityModel.ColumnList)
			{
				// Each cell receives the row id when it is created, and its model is tagged with
				// this row's type and node id.
				GridCellEntity column = new GridCellEntity(colModel, Id);
				column.Model.EntityTypeId = entityModel.Id;
				column.Model.NodeId = NodeId;
				if (column.Type == ModelEntityType.Plugin)
				{
					PluginManager.SetPluginValue(column);
				}

				Entities.Add(column);
			}
		}

		internal GridEntity(GridEntityModel model, XmlNode itemNode, int order, int id)
			: this(model,order, id)
		{
			// Every cell's RelativeLeaf must match a node under itemNode, because SelectSingleNode
			// returns null when nothing matches. The cell Id becomes the row id as text; for
			// example, row 3 gives "3".
			foreach (GridCellEntity entity in Entities)
			{
				entity.Value = itemNode.SelectSingleNode(entity.Model.RelativeLeaf).InnerText;
				entity.Id = Id.ToString();
			}
		}

		/// <summary>
		/// Usable as a Comparison for List.Sort, ordering rows by ascending Order.
		/// </summary>
		internal static int Compare(GridEntity d1, GridEntity d2)
		{
			return d1.Order.CompareTo(d2.Order);
		}

		/// <summary>
		/// Returns the first cell whose column key matches exactly. When no cell matches, a
		/// BTException is thrown instead of returning null.
		/// </summary>
		internal GridCellEntity GetEntityByColumnKey(string columnKey)
		{
			var cols = from
						col in Entities
					   where
						col.Model.ColumnKey.Equals(columnKey)
					   select
						col;

			List<GridCellEntity> lstCol = cols.ToList();
			if (lstCol == null || lstCol.Count <= 0)
				throw new BTException();

			return lstCol[0];
		}


		public override bool Equals(object obj)
		{
			var entity = obj as GridEntity;
			if (entity == null)
				return false;
			
			return (entity.Id == Id && entity.NodeId.Equals(NodeId) && entity.EntityTypeId.Equals(EntityTypeId));
		}

		public override int GetHashCode()
		{
			return base.GetHashCode();
		}

		public override string ToString()
		{
			return string.Format("Id={0};Order={1}", Id.ToString(), Order.ToString());
		}
	}

	#endregion GridEntity
}
