/*
 * Stores a step's columns keyed by Id and looks them up either by Id or by their Order position.
 */
using System.Collections.Generic;

// ReSharper disable once CheckNamespace

namespace CalraVia.SDC.Model {
    /* Tabella del formato dei componenti */

    internal class Layout {
        // il dictionary mi serve per
        // quando mi servono le colonne all'interno
        private readonly Dictionary<int, Column> _dictColumns;

        internal Layout() {
            _dictColumns = new Dictionary<int, Column>();
        }

        /// <summary>
        /// Keeps the given dictionary itself, so later changes made through either reference are
        /// shared.
        /// </summary>
        internal Layout(Dictionary<int, Column> dictColumns) {
            _dictColumns = dictColumns;	
        }

        internal void AddColumn(Column column) {
            _dictColumns.Add(column.Id, column);
        }

        internal int GetNumberOfColumns() {
            return _dictColumns.Count;
        }

        internal Column GetColumnByPosition(int pos) {
            // Scans a fresh copy of all columns and returns the first whose Order equals pos, or
            // null when none does.
            return GetAllColumns().Find(c => c.Order == pos);  
        }

        internal Column GetColumnById(int id) {
            return !_dictColumns.ContainsKey(id) ? null : _dictColumns[id];
        }

        internal List<Column> GetAllColumns() {
            var theList = new List<Column>(_dictColumns.Values);
            return theList;
        }
    }
}
