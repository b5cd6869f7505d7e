/*
 * Keeps an ArrayList of keys beside the base Hashtable storage. Lookups still go through the base
 * table, and the key list supplies only the enumeration order.
 */
using System.Collections;

namespace CalraVia.BTTree.Parser
{
    /// <summary>
    /// A Hashtable that enumerates its entries in the order they were added, so that the tree shows its
    /// nodes in the order of the configuration
    /// </summary>
    internal class InsertionOrderHashtable : Hashtable
    {
        private readonly ArrayList _keys = new ArrayList();

        public override void Add(object key, object value)
        {
            base.Add(key, value);
            // Runs after base.Add, so a duplicate key, which makes base.Add throw, never reaches
            // the key list.
            _keys.Add(key);
        }

        public override void Remove(object key)
        {
            base.Remove(key);
            // ArrayList.Remove drops the first equal key and does nothing when the key is absent,
            // the same as the base Remove.
            _keys.Remove(key);
        }

        public override void Clear()
        {
            base.Clear();
            _keys.Clear();
        }

        public override IDictionaryEnumerator GetEnumerator()
        {
            // Builds a snapshot of the entries with their values read at this call, so changes
            // made later do not affect an enumerator already returned.
            ArrayList entries = new ArrayList();
            foreach (object key in _keys)
            {
                entries.Add(new DictionaryEntry(key, this[key]));
            }
            return new Enumerator(entries);
        }

        /// <summary>
        /// Walks the snapshot; Current returns the boxed DictionaryEntry, as a Hashtable enumerator
        /// does.
        /// </summary>
        private class Enumerator : IDictionaryEnumerator
        {
            private readonly IEnumerator _inner;

            internal Enumerator(ArrayList entries)
            {
                _inner = entries.GetEnumerator();
            }

            public DictionaryEntry Entry { get { return (DictionaryEntry)_inner.Current; } }
            public object Key { get { return Entry.Key; } }
            public object Value { get { return Entry.Value; } }
            public object Current { get { return _inner.Current; } }
            public bool MoveNext() { return _inner.MoveNext(); }
            public void Reset() { _inner.Reset(); }
        }
    }
}
