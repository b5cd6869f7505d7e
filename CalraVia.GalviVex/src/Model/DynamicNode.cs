/*
 * Holds the runtime state of a grid node. This covers its rows (GridEntity, built from
 * EntityModel), its optional tab pages, the Editing rules, and the selection state kept in the
 * inherited Status as a GridStatusInformation. Every read of DynamicEntities sorts the list by
 * Order. Methods that remove or reorder rows build a new list and assign it back, so earlier
 * references to the list go stale. New rows get ids from the NextEntityId counter. Their order is
 * the current maximum plus one, taken over all rows or over one tab. ToXml writes rows grouped
 * under tabPage elements when Editing.ManageTabs is true, and as a flat list otherwise.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Xml;

using CalraVia.Core.Exceptions;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Fa riferimento al nodo caricato dall' XML di configurazione
    /// delle entità  sulla griglia.
    /// E' l'oggetto che contiene tutti gli elementi che devo
    /// visualizzare su Ui
    /// Di questo oggetto sarà creata un'Istanza DynamicNode.
    /// Interagirò con le istance DynamicNode per gestire
    /// 
    /// </summary>
    class DynamicNode : Node
    {
        internal int NextTabId { get; set; }
        /// <summary>
        /// AddNewEntity post-increments this counter, so ids start at 1 and are not handed out
        /// again after removals. GetNextEntityId instead derives a value from the current maximum
        /// id.
        /// </summary>
        internal int NextEntityId { get; set; }

        /// <summary>
        /// An empty list means the grid has no tabs; GetEntitiesToDisplay then returns every row.
        /// </summary>
        internal List<PMTabPage> TabPages { get; set; }

        // file container dataSource per i plugin
        internal string DataSource { get; set; }

        // nodo statico caricato a partire da
        // XML di configurazione
        internal GridEntityModel EntityModel { get; set; }

        internal bool Enabled { get; set; }

        // gestisco la modalità  di editing
        // sia delle entità  della griglia
        // che della tabpage 
        internal Editing Editing { get; set; }

        // lista delle entità  dinamiche che
        // andranno visualizzate
        private List<GridEntity> _dynamicEntities = new List<GridEntity>();
        /// <summary>
        /// The getter sorts the backing list in place with GridEntity.Compare on each read, so
        /// indices from FindIndex match the sorted order. The setter stores the list unsorted; it
        /// is sorted on the next read.
        /// </summary>
        internal List<GridEntity> DynamicEntities
        {
            get
            {
                _dynamicEntities.Sort(GridEntity.Compare);
                return _dynamicEntities;
            }
            set
            {
                _dynamicEntities = value;
            }
        }

     

        /// <summary>
        /// Overrides the base defaults with Grid mode and a GridStatusInformation. Every selection
        /// helper below casts Status to that type.
        /// </summary>
        internal DynamicNode()
        {
            NextEntityId = 1;
            NextTabId = 0;
            Enabled = true;
            TabPages = new List<PMTabPage>();
            Editing = new Editing();
            Mode = NodeViewMode.Grid;
            Status = new GridStatusInformation();

        }

        /// <summary>
        /// Selects the first page by list position, not by Order, and only when pages exist and
        /// none is selected yet.
        /// </summary>
        internal void SetSelectedTabPageIfNecessary()
        {
            if (TabPages == null)
            {
                return;
            }

            if (TabPages.Count == 0)
            {
                return;
            }

            if (GetSelectedPage() != null)
            {
                return;
            }

            SetSelectedPage(TabPages[0]);
        }

        internal void AddTabPage(PMTabPage tPage)
        {
            TabPages.Add(tPage);
        }

        /// <summary>
        /// Returns the first page with the id, or null when there is none or the query throws.
        /// </summary>
        private PMTabPage GetTabPage(int id)
        {
            try
            {
                var tPages =
                    from page in TabPages
                    where page.Id == id
                    select page;

                if (tPages.Count() == 0)
                {
                    return null;
                }

                return tPages.First();
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// First throws on no match, and that exception becomes null. A page whose Name is null
        /// also throws on Equals, which likewise ends in null.
        /// </summary>
        internal PMTabPage GetTabPage(string name)
        {
            try
            {
                var tPages = from page in TabPages
                             where page.Name.Equals(name)
                             select page;
                return tPages.First();
            }
            catch
            {
                return null;
            }

        }

        internal void ResetSelectedPage()
        {
            if (TabPages == null)
            {
                return;
            }

            // Clears only the Selected flag on each page and leaves Status.SelectedTab alone.
            // SetSelectedPage updates both.
            TabPages.ForEach(delegate(PMTabPage p) { p.Selected = false; });
        }

        /// <summary>
        /// GetEntity throws when the id is missing or duplicated; this method turns either case
        /// into null.
        /// </summary>
        internal PMTabPage GetTabPageFromEntityId(int entityId)
        {
            try
            {
                return GetTabPage(GetEntity(entityId).TabPageId);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Returns -1 for an unknown name, so counting by that id only matches rows whose TabPageId
        /// is -1.
        /// </summary>
        internal int GetTabIdFromName(string tabName)
        {
            PMTabPage tabPage = GetTabPage(tabName);

            if (tabPage != null)
            {
                return tabPage.Id;
            }

            return -1;
        }

        /// <summary>
        /// An unknown name gives a null page, and Remove(null) then returns false without changing
        /// the list.
        /// </summary>
        internal bool RemoveTabPage(string tabPageName)
        {
            PMTabPage tPage = GetTabPage(tabPageName);
            return TabPages.Remove(tPage);
        }

        internal int GetNumberOfEntities()
        {
            if (_dynamicEntities == null)
            {
                return 0;
            }

            return _dynamicEntities.Count;
        }

        internal int GetNumberOfEntities(string tabName)
        {
            if (_dynamicEntities == null)
            {
                return 0;
            }

            return GetNumberOfEntitiesFromTabId(GetTabIdFromName(tabName));
        }

        internal int GetNumberOfEntitiesFromTabId(int tabId)
        {
            if (_dynamicEntities == null)
            {
                return 0;
            }

            var entts = from ntts in _dynamicEntities
                        where ntts.TabPageId == tabId
                        select ntts;

            return entts.Count();
        }

        /// <summary>
        /// Reads the backing field directly without sorting. The result keeps the current list
        /// order, and it is an empty list, never null, when no row matches.
        /// </summary>
        internal List<GridEntity> GetAllEntitiesInPage(int tabId)
        {
            var entts = from ntts in _dynamicEntities
                        where ntts.TabPageId.Equals(tabId)
                        select ntts;


            return entts.ToList<GridEntity>();
        }

        /// <summary>
        /// Reading DynamicEntities sorts first. Exactly one row must match: zero matches or
        /// duplicate ids throw BTException.
        /// </summary>
        internal GridEntity GetEntity(int entityId)
        {
            var ntts = from ntt in DynamicEntities where ntt.Id == entityId select ntt;
            List<GridEntity> ntList = ntts.ToList<GridEntity>();

            if (ntList.Count != 1)
            {
                throw new BTException("entity not found");
            }
            else
            {
                return ntList[0];
            }


        }

        internal bool RemoveEntity(int id)
        {
            try
            {
                // Rebuilds the list without the id and assigns it back. The result is true even
                // when no row had that id.
                DynamicEntities = (from ntt in DynamicEntities where ntt.Id != id select ntt).ToList<GridEntity>();
                return true;
            }
            catch
            {
                return false;
            }
        }

        internal void RemoveEntities(List<int> ids)
        {
            // The list is rebuilt once per id, and each result is ignored.
            ids.ForEach((int id) => { RemoveEntity(id); });
        }

        /// <summary>
        /// manage the selected item in GridItem of MainForm
        /// in function of which item has been deleted.
        /// </summary>
        internal int GetNextSelectedEntityOnRemove(List<int> ids)
        {
            // Must be called before the rows are removed, because it looks the ids up in
            // DynamicEntities; an id already gone gives -1. Example: rows with ids [4, 7, 9] in
            // order. Removing 9, which is at the last index 2, gives index 1, so 7 is returned.
            // Removing 4, at index 0, gives index 1, so 7 is returned again. Any exception also
            // yields -1.
            try
            {
                // invalid list
                if (ids.Count < 1)
                {
                    return -1;
                }

                // if you're performing multiple selection
                if (ids.Count > 1)
                {
                    // For a multi-row removal, selection moves to the first row, in sorted order,
                    // that is not being removed.
                    List<int> remainingIds = GetRemainingIds(ids);

                    if (remainingIds.Count == 0)
                    {
                        return -1;
                    }

                    return remainingIds[0];
                }

                // se ho cancellato l' ultimo elemento
                int id = DynamicEntities.FindIndex((GridEntity ntt) => ntt.Id == ids[0]);

                // errore - id non trovato
                if (id < 0)
                {
                    return -1;
                }

                // solo un elemento - canecllato - non ne devo selezionare altri
                if (DynamicEntities.Count == 1)
                {
                    return -1;
                }

                // più elementi - id deve andare in prima posizione
                int restId = -1;
                // The last row hands selection to the row before it; any other row hands it to the
                // row after it.
                if (id == DynamicEntities.Count - 1)
                {
                    restId = id - 1;
                }
                else
                {
                    restId = id + 1;
                }

                // se l'indice restava quello di prima e avevo cancellato l'ultimo elemento
                // mi dava un errore di index out of bounds exception gridEntity
                // questo nel caso in cui cancellassi l' ultimo elemento della lista
                if (restId < 0 || restId > DynamicEntities.Count - 1)
                {
                    return -1;
                }

                return DynamicEntities[restId].Id;
            }
            catch
            {
                return -1;
            }

        }

        /// <summary>
        /// given a list of ids, return the ids  remaining in DynamicEntities
        /// which haven't been selected or - in other term - deleted
        /// </summary>
        /// <param name="ids">list if ids DynamicEntities</param>
        /// <returns>the list with ids</returns>
        private List<int> GetRemainingIds(List<int> ids)
        {
            // Keeps the sorted order of the rows. Example: rows [4, 7, 9] with ids [4, 9] gives
            // [7].
            List<int> retValues = new List<int>();

            DynamicEntities.ForEach((GridEntity ntt) =>
                                      {
                                          if (!ids.Contains(ntt.Id))
                                              retValues.Add(ntt.Id);
                                      });
            return retValues;
        }

        internal void RemoveAllEntities()
        {
            // Assigns a new empty list; selection in Status is not touched.
            DynamicEntities = new List<GridEntity>();
        }

        internal void RemoveAllEntitiesOfTab(int tabId)
        {
            // Keeps every row whose TabPageId differs from tabId and assigns the result back.
            DynamicEntities = (from ntt in DynamicEntities where ntt.TabPageId != tabId select ntt).ToList<GridEntity>();
        }

        internal GridEntity AddNewEntity()
        {
            GridEntityModel engityModel = EntityModel;
            int entityOrder = GetNextEntityOrder();
            // Order is the maximum over all rows plus one. Example: orders 0, 1, 2 give 3, and an
            // empty grid gives 0.
            GridEntity newEntity = new GridEntity(engityModel, entityOrder, NextEntityId++);
            DynamicEntities.Add(newEntity);
            return newEntity;

        }

        internal GridEntity AddNewEntity(int tabId)
        {
            GridEntityModel engityModel = EntityModel;
            // Order is computed only among rows of this tab, so order values repeat across tabs.
            // Each tab starts at 0.
            int entityOrder = GetNextEntityOrder(tabId);
            GridEntity newEntity = new GridEntity(engityModel, entityOrder, NextEntityId++);
            // The tab id is set after construction and before the row is added, so later per-tab
            // queries find the row.
            newEntity.TabPageId = tabId;
            DynamicEntities.Add(newEntity);
            return newEntity;

        }

        internal int GetNextEntityOrder()
        {
            if (DynamicEntities == null)
                return 0;

            if (DynamicEntities.Count == 0)
            {
                return 0;
            }

            // Max is only reached with at least one row, so it never throws on an empty sequence
            // here.
            int order = DynamicEntities.Max((GridEntity w) => w.Order);
            return order + 1;
        }

        internal int GetNextEntityOrder(int tabId)
        {
            List<GridEntity> entts = GetAllEntitiesInPage(tabId);

            if (entts == null)
                return 0;

            if (entts.Count == 0)
                return 0;

            // Example: the tab's rows have orders 0 and 1, so the result is 2.
            int order = entts.Max((GridEntity w) => w.Order);
            return order + 1;
        }

        internal int GetNextEntityId()
        {
            if (DynamicEntities == null)
                return 1;

            if (DynamicEntities.Count == 0)
            {
                return 1;
            }

            // Example: ids 1, 4, 6 give 7. Gaps left by removed rows are not reused.
            int id = DynamicEntities.Max((GridEntity w) => w.Id);
            return id + 1;
        }

        /// <summary>
        /// ordina le tabPages in base al loro order
        /// </summary>
        internal void ReorderTabs()
        {
            // Builds a new list sorted by ascending Order and replaces TabPages with it.
            var orderedList = (from ntt in TabPages orderby ntt.Order ascending select ntt);
            TabPages = orderedList.ToList<PMTabPage>();
        }

        internal void ReorderDynamicEntities()
        {
            var orderedList = (from ntt in DynamicEntities orderby ntt.Order ascending select ntt);
            // Assigning through the setter replaces the list; the next read sorts it again with
            // GridEntity.Compare.
            DynamicEntities = orderedList.ToList<GridEntity>();
        }

        /// <summary>
        /// date due entities da movimentare
        /// mi occupo dello swap degll'ordine
        /// </summary>
        /// <param name="ntt1Id">id prima entity</param>
        /// <param name="ntt2Id">id seconda entity</param>
        private void SwitchEntitiesOrder(int ntt1Id, int ntt2Id)
        {
            // Both ids must exist exactly once, or GetEntity throws. The swapped orders only take
            // effect in the list after the re-sort.
            GridEntity ntt1 = GetEntity(ntt1Id);
            GridEntity ntt2 = GetEntity(ntt2Id);

            int order = ntt1.Order;
            ntt1.Order = ntt2.Order;
            ntt2.Order = order;

            ReorderDynamicEntities();
        }

        internal void SwitchEntitiesOrder(List<int> idList, bool moveDown)
        {
            if (moveDown)
            {
                // When moving down, the row with the highest order moves first so that selected
                // rows do not swap with each other. Example: A(0) and B(1) are selected above
                // C(2). B swaps with C, then A swaps with C, which gives C, A, B. In ascending
                // order, A and B would swap twice and nothing would move.
                idList = (from id in idList orderby GetEntity(id).Order descending select id).ToList<int>();
            }
            else
            {
                // When moving up, the row with the lowest order goes first, for the same reason.
                idList = (from id in idList orderby GetEntity(id).Order ascending select id).ToList<int>();
            }

            idList.ForEach((int id) =>
            {
                SwitchEntitiesOrder(id, GetNearEntityId(id, moveDown));
            });

        }

        /// <summary>
        /// Returns the id of the row next to the given one, in the given direction. With a tab
        /// selected, only that tab's rows count as neighbours.
        /// </summary>
        private int GetNearEntityId(int id, bool moveDown)
        {
            List<GridEntity> entities = DynamicEntities;

            // se sono in modalità di edit delle tabPages
            // gli elementi con cui devo agire sono quelli
            // della selected tab
            PMTabPage selectedTab = GetSelectedPage();

            if (selectedTab != null)
            {
                entities = GetAllEntitiesInPage(selectedTab.Id);
            }

            // The first row cannot move up and the last row cannot move down. index ± 1 would
            // leave the list and throw ArgumentOutOfRangeException.
            int index = entities.FindIndex((GridEntity ntt) => ntt.Id == id);

            if (moveDown)
            {
                return entities[index + 1].Id;
            }

            return entities[index - 1].Id;


        }

        /// <summary>
        /// Writes an XML fragment with no declaration or single root. With tabs it looks like
        /// `&lt;tabPage name="..."&gt;&lt;item
        /// id="3"&gt;&lt;leaf&gt;value&lt;/leaf&gt;&lt;/item&gt;&lt;/tabPage&gt;`, one tabPage per
        /// page in list order; without tabs it is the items alone.
        /// </summary>
        internal string ToXml()
        {
            StringWriter stringWriter = new StringWriter();
            XmlTextWriter wr = new XmlTextWriter(stringWriter);
            if (Editing.ManageTabs)
            {
                TabPages.ForEach(delegate(PMTabPage page) 
                {
                    wr.WriteStartElement("tabPage");
                    wr.WriteAttributeString("name", page.Name);
                    WriteEntitiesToXml(GetAllEntitiesInPage(page.Id), wr);
                    wr.WriteEndElement();                    
                });
            }
            else
            {
                WriteEntitiesToXml(DynamicEntities, wr);
            }

            // Flush pushes the writer's buffered output into the StringWriter before its text is
            // read.
            wr.Flush();
            wr.Close();

            return stringWriter.ToString();
        }

        /// <summary>
        /// Writes one item element per row with its id, and one child per cell. Each child is named
        /// by the column model's RelativeLeaf and holds the cell's Value as text.
        /// </summary>
        private void WriteEntitiesToXml(List<GridEntity> entities, XmlTextWriter wr)
        {
            entities.ForEach(delegate(GridEntity ntt)
            {
                wr.WriteStartElement("item");
                wr.WriteAttributeString("id", ntt.Id.ToString());

                foreach(GridCellEntity e in ntt.Entities)
                {                    
                    wr.WriteStartElement(e.Model.RelativeLeaf);
                    wr.WriteString(e.Value);
                    wr.WriteEndElement();
                }
                wr.WriteEndElement();
            });
        }

        internal int GetNextTabOrder()
        {
            if (TabPages == null)
                return 0;

            if (TabPages.Count == 0)
            {
                return 0;
            }

            // Example: page orders 0 and 2 give 3; no pages gives 0.
            return TabPages.Max((PMTabPage w) => w.Order) + 1;
        }

        internal PMTabPage GetSelectedPage()
        {
            // Relies on Status being the GridStatusInformation set in the constructor. Any other
            // type would make `as` return null, and the property access would then throw
            // NullReferenceException.
            return (Status as GridStatusInformation).SelectedTab;
        }

        /// <summary>
        ///  Restituisco le entities sulla griglia.
        ///  Per ora non metto la shown e la hidden
        /// </summary>
        /// <returns></returns>
        internal List<GridEntity> GetSelectedEntities()
        {
            // Returns the live list, so adding to or removing from it changes the stored
            // selection.
            return (Status as GridStatusInformation).SelectedItems;
        }

        /// <summary>
        /// le entities che devono essere visualizzate
        /// come funzione del tab selected
        /// </summary>
        /// <returns></returns>
        internal List<GridEntity> GetEntitiesToDisplay()
        {

            // When pages exist, a page must be selected; SetSelectedTabPageIfNecessary guarantees
            // one.
            if (TabPages.Count == 0)
            {
                return DynamicEntities;
            }

            return GetAllEntitiesInPage(GetSelectedPage().Id);
        }

        private void SetSelectedPage(PMTabPage page)
        {
            // Clears every page flag before setting the new one, so at most one page is flagged. A
            // null page leaves no selection.
            ResetSelectedPage();
            if (page != null)
            {
                page.Selected = true;
            }

            (Status as GridStatusInformation).SelectedTab = page;
        }

        /// <summary>
        /// isposto il focused Item che l'elemento
        /// che è stato cliccato sulla tabella
        /// </summary>
        /// <param name="ntt"></param>
        internal void SetFocusedEntity(GridCellEntity ntt)
        {
            (Status as GridStatusInformation).FocusedEntity = ntt;
        }

        /// <summary>
        /// Riposta tutti gli item selezionati
        /// </summary>
        internal void ResetSelectedEntities()
        {
            (Status as GridStatusInformation).SelectedItems = new List<GridEntity>();
        }

        /// <summary>
        /// riposta l'item clikkato sul
        /// focusedItem
        /// </summary>
        internal void ResetFocusedEntity()
        {
            // Passes null, so GetFocusedEntity returns null afterwards.
            SetFocusedEntity(null);
        }

        /// <summary>
        /// Appends to the current list without checking for duplicates.
        /// </summary>
        internal void AddSelectedEntity(GridEntity ntt)
        {
            (Status as GridStatusInformation).SelectedItems.Add(ntt);
        }

        internal void SetSelectedPage(string pageName)
        {
            // An unknown name resolves to null and clears the selection.
            SetSelectedPage(GetTabPage(pageName));
        }

        internal PMTabPage SetFirstTabPageSelected()
        {
            // Picks the page with the lowest Order, unlike SetSelectedTabPageIfNecessary, which
            // takes list position.
            PMTabPage fPage = GetFirstTabPage();
            SetSelectedPage(fPage);
            return fPage;
        }

        internal PMTabPage GetFirstTabPage()
        {
            if (TabPages == null)
            {
                return null;
            }

            if (TabPages.Count == 0)
            {
                return null;
            }

            var orderedList = (from p in TabPages orderby p.Order ascending select p);
            // A stable ascending sort, so among pages with equal Order the earliest in the list
            // wins.
            return orderedList.ToList<PMTabPage>()[0];
        }

        internal GridCellEntity UpdateGridCellEntityValue(int entityId, string value, string columnKey)
        {
            // Throws when the entity id is missing or duplicated.
            GridEntity ntt = GetEntity(entityId);
            return UpdateGridCellEntityValue(ntt, value, columnKey);
        }

        internal GridCellEntity UpdateGridCellEntityValue(GridEntity ntt, string value, string columnKey)
        {
            GridCellEntity e = ntt.GetEntityByColumnKey(columnKey);
            // Changes only the cell's Value. A plugin cell's plugin is not updated here.
            e.Value = value;
            return e;
        }

        internal GridCellEntity GetFocusedEntity()
        {
            return (Status as GridStatusInformation).FocusedEntity;
        }


    }

    /// <summary>
    /// definisco la logica di editing per la dynamicGrid
    /// </summary>
    internal class Editing
    {
        // -------------------------------------------
        // GRANULARITA' = stato della DynamicGridEditor.
        // Queste proprietà  indicano come dovrà
        // essere visualizzata la GUI e come dovrà
        // reagire a determinati agenti.
        // Queste informazioni dovranno essere passate 
        // dalle configurazioni standard
        // dynamicEditor - riquivo xml
        // -------------------------------------------
        internal int MinPages { get; set; }
        /// <summary>
        /// Defaults are no limits at all: int.MaxValue pages and items, and a minimum of 0 pages.
        /// </summary>
        internal int MaxPages { get; set; }
        internal TabPagesEditing TabPages { get; set; }
        internal int MaxItems { get; set; }
        internal bool AddOrRemoveItem { get; set; }
        /// <summary>
        /// Tab management is on only when a TabPagesEditing object has been assigned. The
        /// constructor leaves it null, so a new grid has tabs off, and ToXml writes a flat list.
        /// </summary>
        internal bool ManageTabs
        {
            get
            {
                return TabPages != null;
            }
        }
        // --------------------------------------------


        internal Editing()
        {
            MaxItems = int.MaxValue;
            AddOrRemoveItem = true;
            MinPages = 0;
            MaxPages = int.MaxValue;
            TabPages = null;
        }
    }
}
