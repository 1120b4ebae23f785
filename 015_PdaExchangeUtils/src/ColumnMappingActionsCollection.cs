using System;
using System.Collections.Generic;
using System.Data.SqlTypes;

namespace PdaExchangeUtils
{
    /// <summary>
    /// Представляет сопоставление типов данных MS SQL Server типам, доступным в MySql
    /// </summary>
    internal sealed class ColumnMappingActionsCollection : ICollection<ColumnMappingActions>
    {
        #region Fields

        private readonly Dictionary<Type, ColumnMappingActions> actions =
            new Dictionary<Type, ColumnMappingActions>();

        #endregion

        #region Properties

        #region Default Properties

        /// <summary>
        /// Возвращает стандартный набор сопоставлений
        /// </summary>
        public static readonly ColumnMappingActionsCollection DefaultMapping = new ColumnMappingActionsCollection
        {
            {
                typeof (SqlBoolean), (sz, p, s) => "bool", () => "'0'"
            },
            {
                typeof (SqlByte), (sz, p, s) => "tinyint", () => "'0'"
            },
            {
                typeof (SqlInt16), (sz, p, s) => "smallint", () => "'0'"
            },
            {
                typeof (SqlInt32), (sz, p, s) => "int", () => "'0'"
            },
            {
                typeof (SqlInt64), (sz, p, s) => "bigint", () => "'0'"
            },
            {
                typeof (SqlSingle), (sz, p, s) => "float", () => "'0.0'"
            },
            {
                typeof (SqlDouble), (sz, p, s) => "double", () => "'0.0'"
            },
            {
                typeof (SqlDecimal), (sz, p, s) => string.Format("decimal({0},{1})", p, s), () => "'0.0'"
            },
            {
                typeof (SqlMoney), (sz, p, s) => "decimal(19,4)", () => "'0.0'"
            },
            {
                typeof (SqlDateTime), (sz, p, s) => "datetime", () => "'0000-00-00 00:00:00'"
            },
            {
                typeof (SqlString), (sz, p, s) => sz > 255 ? string.Format("text({0})", sz) : string.Format("varchar({0})", sz), () => "''"
            },
            {
                typeof (SqlGuid), (sz, p, s) => "varchar(36)", () => "''"
            },
            {
                typeof (SqlBinary), (sz, p, s) => ThrowException(typeof (SqlBinary)),
                () => ThrowException(typeof (SqlBinary))
            },
            {
                typeof (SqlXml), (sz, p, s) => ThrowException(typeof (SqlXml)),
                () => ThrowException(typeof (SqlXml))
            }
        };

        #endregion

        #endregion

        #region Methods

        #region Interface Methods

        /// <summary>
        /// Добавляет новое сопоставление в коллекцию
        /// </summary>
        public void Add(ColumnMappingActions item)
        {
            actions.Add(item.DataType, item);
        }

        /// <summary>
        /// Очищает коллекцию.
        /// </summary>
        public void Clear()
        {
            actions.Clear();
        }

        /// <summary>
        /// Определяет, содержит ли коллекция конкретный элемент
        /// </summary>
        public bool Contains(ColumnMappingActions item)
        {
            return actions.ContainsValue(item);
        }

        /// <summary>
        /// Копирует элементы коллекции в массив, начиная с заданного индекса
        /// </summary>
        public void CopyTo(ColumnMappingActions[] array, int arrayIndex)
        {
            actions.Values.CopyTo(array, arrayIndex);
        }

        /// <summary>
        /// Возвращает число элементов, содержащихся в коллекции.
        /// </summary>
        public int Count
        {
            get { return actions.Count; }
        }

        /// <summary>
        /// Возвращает логическое значение, указывающее, является ли коллекция доступной только для чтения.
        /// </summary>
        public bool IsReadOnly
        {
            get { return false; }
        }

        /// <summary>
        /// Удаляет из коллекции сопоставление для типа данных указанного объекта.
        /// </summary>
        public bool Remove(ColumnMappingActions item)
        {
            return actions.Remove(item.DataType);
        }

        /// <summary>
        /// Возвращает перечислитель, выполняющий перебор элементов коллекции.
        /// </summary>
        /// <returns>
        /// IEnumerator, который можно использовать для перебора коллекции.
        /// </returns>
        public IEnumerator<ColumnMappingActions> GetEnumerator()
        {
            return actions.Values.GetEnumerator();
        }

        #endregion

        /// <summary>
        /// Возвращает перечислитель, выполняющий перебор элементов коллекции.
        /// </summary>
        /// <returns>
        /// IEnumerator, который можно использовать для перебора коллекции.
        /// </returns>
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <summary>
        /// Возвращает сопоставление для заданного типа данных
        /// </summary>
        public ColumnMappingActions this[Type dataType]
        {
            get
            {
                ColumnMappingActions retVal;
                if (actions.TryGetValue(dataType, out retVal))
                {
                    return retVal;
                }
                ThrowException(dataType);
                return null;
            }
        }

        /// <summary>
        /// Добавляет новое сопоставление в коллекцию по отдельным параметрам
        /// </summary>
        public void Add(Type dataType,
                        ColumnTypeToMySqlTypeAction typeAction,
                        ColumnTypeToMySqlDefaultValueAction defaultValueAction)
        {
            Add(new ColumnMappingActions(dataType, typeAction, defaultValueAction));
        }

        /// <summary>
        /// Возвращает значение, определяющее, содержит ли коллекция сопоставление для заданного типа
        /// </summary>
        public bool Contains(Type dataType)
        {
            if (dataType == null)
            {
                throw new ArgumentNullException("dataType");
            }
            return actions.ContainsKey(dataType);
        }

        internal static string ThrowException(Type dataType)
        {
            throw new ColumnMappingActionsException(string.Format("Сопоставление для типа '{0}' не реализовано",
                                                                  dataType.Name));
        }

        #endregion
    }
}
