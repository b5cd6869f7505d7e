/*
 * Defines a grid's row model (GridEntityModel), its column models (GridCellEntityModel) and the
 * cells (GridCellEntity) built from them. Each cell copies its column model's settings. For
 * Plugin-type cells it also creates a plugin through PluginManager.CreatePlugin. A cell's
 * description comes from its plugin when there is one, and from its raw Value otherwise.
 * GridEntityModel lists the columns. It also gathers their image ids, localizes its own tag and
 * comment, finds a column by tag and passes language changes to each column.
 */
using System;
using System.Collections.Generic;
using System.Text;



namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Classe che rappresenta una entità all' interno di una riga
    /// della tabella.
    /// E' generata dalla classe  GridCellEntityModel
    /// </summary>
    class GridCellEntity : ModelEntity
    {
        internal GridCellEntity(GridCellEntityModel model, int entityId)
        {
            this.Model = model;
            EntityId = entityId.ToString();
            // The cell id combines node, row and column. Example: NodeId "n1", entity 5 and key
            // "col" give "n1.5.col".
            Id = string.Format("{0}.{1}.{2}", Model.NodeId, EntityId, model.Key);
            RegExp = model.RegExp;
            RegExpMsg = model.RegExpMsg;
            Type = model.Type;
            PluginNode = model.PluginNode;
            Range = model.Range;
            LocalizeTag = model.LocalizeTag;
            // PluginInstance must be copied before CreatePlugin, which reads it from this cell.
            PluginInstance = model.PluginInstance;

            if (Type == ModelEntityType.Plugin)
            {
                // CreatePlugin can return null. GetValueDescription then falls back to Value.
                Plugin = Managers.PluginManager.CreatePlugin(this);
            }

            // Value is set after the plugin exists, and no value is pushed into the plugin here;
            // PluginManager.SetPluginValue does that separately.
            Value = model.DefaultValue;
            Tag = model.Tag;
            TagComm = model.TagComm;
            DefaultValue = model.DefaultValue;
            Leaf = model.Leaf;
            Order = model.Order;
            List = model.List;
        }

        internal string EntityId { get; set; }

        internal GridCellEntityModel Model { get; set; }

        public override string ToString()
        {
            return GetValueDescription();
        }

        internal string GetValueDescription()
        {
            if (Plugin == null)
            {
                return Value;
            }
            else
            {
                return Plugin.GetDescription();
            }

        }
    }

    class GridCellEntityModel : ModelEntity
    {
        internal string GetValueDescription()
        {
            if (Plugin == null)
            {
                return Value;
            }
            else
            {
                return Plugin.GetDescription();
            }

        }

        internal string RelativeLeaf { get; set; }


        internal string Key { get; set; }

        internal string NodeId { get; set; }

        internal string EntityTypeId { get; set; }

        internal string DataSource { get; set; }

        internal string ColumnKey { get; set; }

        internal int ColumnWidth { get; set; }

        internal int DefaultColumnWidth { get; set; }

        internal ColumnWidthType WidthType { get; set; }


        /// <summary>
        /// New column models start with empty node and entity-type ids and Auto width.
        /// </summary>
        internal GridCellEntityModel()
        {
            NodeId = string.Empty;
            EntityTypeId = string.Empty;
            WidthType = ColumnWidthType.Auto;

        }
    }

    class GridEntityModel
    {
        internal string Id { get; set; }


        internal string Tag { get; set; }


        internal string TagCom { get; set; }

        // questa è la lista degli elementi dello 
        // stesso tipo che andranno visualizzati su UI
        // nella win form principale
        // In pratica si tratta delle colonne della tabella 
        // visualizzata
        // A runtime sarà necessario visualizzare le colonne 
        // e trasformarle in righe.
        internal List<GridCellEntityModel> ColumnList { get; set; }

        // Qui c'è il nome del file di dati
        // contenente le informazioni da visualizzare
        internal string DataSource { get; set; }

        // Node a you belongs the model
        internal string NodeId { get; set; }

        internal bool AreColumnWidthInited { get; set; }

        internal GridEntityModel()
        {
            Id = null;

            Tag = null;

            DataSource = null;

            NodeId = null;

            ColumnList = new List<GridCellEntityModel>();

            TagCom = null;

            AreColumnWidthInited = false;
        }

        /// <summary>
        /// Concatenates each column's IdImgList in column order. Duplicates are kept.
        /// </summary>
        internal List<string> GetImagesId()
        {
            List<string> rVal = new List<string>();

            foreach (GridCellEntityModel cnt in ColumnList)
            {
                rVal.AddRange(cnt.IdImgList);
            }

            return rVal;
        }

        /// <summary>
        /// Returns null when there is no Tag; otherwise the localized text for the tag.
        /// </summary>
        internal string GetDescription()
        {
            if (Tag != null)
            {
                return Localization.Localize.GetString(Tag);
            }
            else
            {
                return null;
            }
        }

        internal string GetComment()
        {
            if (TagCom != null)
            {
                return Localization.Localize.GetString(TagCom);
            }
            else
            {
                return null;
            }
        }

        internal GridCellEntityModel GetColumnModel(string tag)
        {
            GridCellEntityModel rval = null;
            // Scans every column, so the last column with a matching Tag wins, and null means no
            // match. A column with a null Tag throws NullReferenceException.
            ColumnList.ForEach((GridCellEntityModel dec) => { if (dec.Tag.Equals(tag)) { rval = dec; } });
            return rval;
        }

        internal void ChangeLanguage()
        {
            // A null column list is skipped, so the call is a no-op.
            if (ColumnList == null)
            {
                return;
            }

            foreach (GridCellEntityModel colModel in ColumnList)
            {
                colModel.ChangeLanguage();
            }
        }

    }
}
