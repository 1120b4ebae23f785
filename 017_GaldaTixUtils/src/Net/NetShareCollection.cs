using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace GaldaTix.Utils.Net
{
    /// <summary>
    /// Коллекция общих ресурсов компьютера в сети.
    /// </summary>
    /// <remarks>
    /// Информация получена с <a href="http://msdn.microsoft.com/ru-ru/library/windows/desktop/bb525929.aspx"/>
    /// </remarks>    
    public sealed class NetShareCollection : ICollection, IEnumerable<NetShare>
    {
        private readonly List<NetShare> shareList;

        private NetShareCollection(String computerName, List<NetShare> shareList)
        {
            if (String.IsNullOrEmpty(computerName))
                throw new ArgumentNullException("computerName");

            if (shareList == null)
                throw new ArgumentNullException("shareList");

            ComputerName = computerName;
            this.shareList = shareList;
        }

        #region ICollection<NetShare> Members

        /// <summary>
        /// Копирует содержимое коллекции в массив, начиная с указанного индекса массива.
        /// </summary>
        /// <param name="array">
        /// Массив, предназначенный для копирования в него данных.
        /// Массив должен иметь индексацию, начиная с нуля.
        /// </param>
        /// <param name="index">
        /// Индекс в массиве <paramref name="array"/>, начиная с которого будет выполняться копирование.
        /// Индекс может принимать значения в диапазоне - от 0 до <see cref="Count"/> - 1.
        /// </param>
        void ICollection.CopyTo(Array array, Int32 index)
        {
            ((ICollection) shareList).CopyTo(array, index);
        }

        /// <summary>
        /// Получает количество элементов в коллекции.
        /// </summary>
        /// <value>
        /// Количество элементов в коллекции.
        /// </value>
        Int32 ICollection.Count
        {
            get { return Count; }
        }

        /// <summary>
        /// Получает значение, показывающее, является ли доступ к коллекции синхронизированным.
        /// </summary>
        /// <value>
        /// <b>True</b> если доступ к коллекции синхронизирован, иначе - <b>False</b>.
        /// </value>
        Boolean ICollection.IsSynchronized
        {
            get { return false; }
        }

        /// <summary>
        /// Получает объект, который может использоваться для синхронизации доступа к коллекции.
        /// </summary>
        /// <value>
        /// Объект, который может использоваться для синхронизации доступа к коллекции.
        /// </value>
        Object ICollection.SyncRoot
        {
            get { return this; }
        }

        #endregion

        #region IEnumerable Members

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        #endregion

        #region IEnumerable<NetShare> Members

        /// <summary>
        /// Возвращает перечислитель, выполняющий перебор элементов коллекции.
        /// </summary>
        /// <returns>
        /// Интерфейс <see cref="IEnumerator{T}"/> для выполнения перебора элементов
        /// коллекции.
        /// </returns>
        public IEnumerator<NetShare> GetEnumerator()
        {
            return shareList.GetEnumerator();
        }

        #endregion

        /// <summary>
        /// Копирует содержимое коллекции в массив, начиная с указанного индекса массива.
        /// </summary>
        /// <param name="array">
        /// Массив, предназначенный для копирования в него данных.
        /// Массив должен иметь индексацию, начиная с нуля.
        /// </param>
        /// <param name="index">
        /// Индекс в массиве <paramref name="array"/>, начиная с которого будет выполняться копирование.
        /// Индекс может принимать значения в диапазоне - от 0 до <see cref="Count"/> - 1.
        /// </param>
        public void CopyTo(NetShare[] array, Int32 index)
        {
            ((ICollection)this).CopyTo(array, index);
        }

        /// <summary>
        /// Получает значение, определяющее, содержит ли данная коллекция указанный общий ресурс.
        /// </summary>
        /// <param name="shareName">
        /// Общий ресурс, который нужно найти в коллекции.
        /// </param>
        /// <returns>
        /// <b>True</b> если указанный общий ресурс найден в коллекции, иначе - <b>False</b>.
        /// </returns>
        public Boolean Contains(String shareName)
        {
            return shareList.Exists(share => String.Compare(share.Name, shareName, true) == 0);
        }

        /// <summary>
        /// Перечисляет сетевые ресурсы локального компьютера.
        /// </summary>
        /// <returns>
        /// Объект <see cref="NetShareCollection"/>, содержащий общие ресурсы локального компьютера.
        /// </returns>
        public static NetShareCollection EnumerateShares()
        {
            return EnumerateShares(null);
        }

        /// <summary>
        /// Перечисляет сетевые ресурсы указанного компьютера.
        /// </summary>
        /// <param name="computerName">
        /// Имя компьютера. Если имя не указано, будет перечислены сетевые ресурсы локального компьютера.
        /// </param>
        /// <returns>
        /// Объект <see cref="NetShareCollection"/>, содержащий общие ресурсы указанного компьютера.
        /// </returns>
        public static NetShareCollection EnumerateShares(String computerName)
        {
            if (String.IsNullOrEmpty(computerName))
                computerName = Environment.MachineName;

            var resume = 0;
            var buffer = IntPtr.Zero;
            Int32 error;
            var list = new List<NetShare>();

            do
            {
                try
                {
                    Int32 count, total;
                    error = UnsafeNativeMethods.NetShareEnum(
                        computerName, 502, out buffer, -1, out count, out total, ref resume);

                    switch (error)
                    {
                        case NativeMethods.ERROR_SUCCESS:
                        case NativeMethods.ERROR_MORE_DATA:
                            for (var i = 0; i < count; i++)
                            {
                                var data = (NativeMethods.SHARE_INFO_502)Marshal.PtrToStructure(
                                    new IntPtr(buffer.ToInt64() + NativeMethods.SHARE_INFO_502.Size * i), typeof(NativeMethods.SHARE_INFO_502));

                                list.Add(new NetShare(data));
                            }
                            break;
                        default:
                            throw new Win32Exception(error);
                    }
                }
                finally
                {
                    UnsafeNativeMethods.NetApiBufferFree(buffer);
                }
            } while (error == NativeMethods.ERROR_MORE_DATA);

            return new NetShareCollection(computerName, list);
        }

        /// <summary>
        /// Получает имя компьютера для которого перечислялись сетевые ресурсы.
        /// </summary>
        /// <value>
        /// Имя компьютера для которого перечислялись сетевые ресурсы.
        /// </value>
        public String ComputerName { get; private set; }

        /// <summary>
        /// Получает количество элементов в коллекции.
        /// </summary>
        /// <value>
        /// Количество элементов в коллекции.
        /// </value>
        public Int32 Count
        {
            get { return shareList.Count; }
        }
    }
}
