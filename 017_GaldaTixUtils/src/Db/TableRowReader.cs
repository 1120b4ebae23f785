using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SqlClient;

namespace GaldaTix.Utils.Db
{
    public class DbField : IDbField
    {
        internal DbField()
        {

        }
        /// <summary>
        /// Наименование поля таблицы.
        /// </summary>
        public string ColumnName { get; internal set; }

        /// <summary>
        /// Порядковый номер поля.
        /// </summary>
        public int ColumnOrdinal { get; internal set; }

        /// <summary>
        /// Размер поля в байтах.
        /// </summary>
        public int ColumnSize { get; internal set; }

        /// <summary>
        /// Числовая точность (если поле числового типа).
        /// </summary>
        public int NumericPrecision { get; internal set; }

        /// <summary>
        /// Масштаб (если поле числового типа).
        /// </summary>
        public int NumericScale { get; internal set; }

        /// <summary>
        /// Является ли поле уникальным ключом таблицы.
        /// </summary>
        public bool IsUnique { get; internal set; }

        /// <summary>
        /// Является ли поле первичным ключом.
        /// </summary>
        public bool IsKey { get; internal set; }

        /// <summary>
        /// Истинная таблица поля, взятая из исходной таблицы.
        /// </summary>
        public string BaseTableName { get; internal set; }

        /// <summary>
        /// Тип данных поля.
        /// </summary>
        public Type DataType { get; internal set; }

        /// <summary>
        /// Допустимость NULL.
        /// </summary>
        public bool AllowDBNull { get; internal set; }

        /// <summary>
        /// Еще один тип данных SQL сервера.
        /// </summary>
        public int ProviderType { get; internal set; }

        /// <summary>
        /// Еще один тип данных SQL сервера.
        /// </summary>
        public string DataTypeName { get; internal set; }
    }

    public class DbFieldCollection : ICollection, IEnumerable<IDbField>
    {
        private readonly IList<IDbField> fields;

        private readonly Dictionary<string, int> nameToIndex;


        internal DbFieldCollection(IList<IDbField> fields)
        {
            if (fields == null)
            {
                throw new ArgumentNullException("fields");
            }

            this.fields = fields;

            nameToIndex = new Dictionary<string, int>(fields.Count);

            for (int i = 0; i < this.fields.Count; i++)
            {
                string key = this.fields[i].ColumnName.ToLower();
                if (!nameToIndex.ContainsKey(key))
                {
                    nameToIndex.Add(key, i);
                }
            }
        }

        public IDbField this[int index]
        {
            get
            {
                return fields[index];
            }
        }

        public IDbField this[string name]
        {
            get
            {
                if (string.IsNullOrEmpty(name))
                {
                    throw new ArgumentNullException("name");
                }

                int index;
                if (nameToIndex.TryGetValue(name.ToLower(), out index))
                {
                    return this[index];
                }

                return null;
            }
        }

        #region Реализация ICollection

        public void CopyTo(IDbField[] array, int index)
        {
            fields.CopyTo(array, index);
        }

        #endregion

        #region Реализация IEnumerable<IDbField>

        public IEnumerator<IDbField> GetEnumerator()
        {
            return fields.GetEnumerator();
        }

        #endregion

        #region Реализация IEnumerable

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        #endregion

        #region Реализация ICollection

        void ICollection.CopyTo(Array array, int index)
        {
            ((ICollection)fields).CopyTo(array, index);
        }

        public int Count { get { return fields.Count; } }
        public bool IsSynchronized { get { return false; } }
        public object SyncRoot { get { return this; } }

        #endregion

        /// <summary>
        /// Возвращает порядковый номер поля по имени. Регистр имени не важен. Если указанное имя поля не выбрано, то возвращается -1.
        /// </summary>
        /// <param name="name">Имя поля.</param>
        /// <returns>Порядковый номер поля.</returns>
        public int IndexOf(string name)
        {
            string localName = (name == null) ? string.Empty : name;
            int index;
            if (!nameToIndex.TryGetValue(localName.ToLower(), out index))
            {
                return -1;
            }

            return index;
        }
    }
}
