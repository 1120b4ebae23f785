/*
 * Read-only row of values that wraps a caller-supplied list by reference, so later changes to that
 * list show through. Values are read by position or, for rows built with an owning table, by
 * column name. Enumeration and copying delegate to the list.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace GaldaTix.Utils.Data
{
    public class LightDataRow : ICollection, IEnumerable<object>
    {
        #region PrivateMembers

        private readonly IList<object> _values;

        #endregion

        #region Constructors

        internal LightDataRow(LightDataTable table, IList<object> dataValues)
        {
            if (table == null)
                throw new ArgumentNullException("table");
            if (dataValues == null)
                throw new ArgumentNullException("dataValues");

            Table = table;
            _values = dataValues;
        }

        /// <summary>
        /// Rows built here have no Table, so only positional access works; the name indexer needs
        /// Table to be set.
        /// </summary>
        public LightDataRow(IList<object> dataValues)
        {
            if (dataValues == null)
                throw new ArgumentNullException("dataValues");

            _values = dataValues;
        }

        #endregion

        #region PublicProperties

        public LightDataTable Table { get; private set; }

        #endregion

        #region IesPublicMethods

        public object this[int index]
        {
            get { return _values[index]; }
        }

        /// <summary>
        /// Resolves the name to a position through the owning table's column list, then reads the
        /// value by index.
        /// </summary>
        public object this[string name]
        {
            get { return this[Table.Columns.IndexOf(name)]; }
        }

        #endregion

        #region ICollectionImplementation

        /// <summary>
        /// Needs the wrapped list to implement the non-generic ICollection, as List and arrays do.
        /// </summary>
        void ICollection.CopyTo(Array array, int index)
        {
            ((ICollection) _values).CopyTo(array, index);
        }

        public int Count
        {
            get { return _values.Count; }
        }

        public bool IsSynchronized
        {
            get { return false; }
        }

        /// <summary>
        /// The row itself serves as the lock object; IsSynchronized is false, so callers must take
        /// that lock themselves.
        /// </summary>
        public object SyncRoot
        {
            get { return this; }
        }

        #endregion

        #region IEnumerableImplementation

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        #endregion

        #region IEnumerableGenericImplementation

        public IEnumerator<object> GetEnumerator()
        {
            return _values.GetEnumerator();
        }

        #endregion

        public void CopyTo(object[] array, int index)
        {
            _values.CopyTo(array, index);
        }
    }
}
