using System.Reflection;

namespace GaldaTix.Utils.Forms
{
    /// <summary>
    /// Работа с именованным контестом для форм
    /// и диалоговых окон приложения
    /// </summary>
    internal static class FormDataSlot
    {
        #region Constants and Fields

        /// <summary>
        /// Имя именованного слота наименовании продукта
        /// </summary>
        private const string SlotName = "__FormDataSlot_Product_Name__";

        #endregion

        #region Methods (1 public)

        /// <summary>
        /// Возвращает название продукта. Как правило, название наименования
        /// в предоставленной информации о сборке.
        /// </summary>
        /// <returns>Название продуктам если данные в наличии, иначе
        /// пустая строковая константа</returns>
        public static string GetProductName()
        {
            lock (System.AppDomain.CurrentDomain)
            {
                var localSlot = System.AppDomain.CurrentDomain.GetData(SlotName);
                if (localSlot == null)
                {
                    localSlot = GetProductNameCore();
                    System.AppDomain.CurrentDomain.SetData(SlotName, localSlot);
                }

                return (string)localSlot;
            }
        } // method: GetProductName()

        #endregion

        #region Methods (1 private)

        /// <summary>
        /// Возвращает имя продукта
        /// </summary>
        /// <returns>имя продукта если данная о продкте имеют место, иначе
        /// пустая строковая константа</returns>
        private static string GetProductNameCore()
        {
            Assembly assembly = Assembly.GetEntryAssembly();
            var result = string.Empty;
            var assembles = assembly == null ? new object[0] : assembly.GetCustomAttributes(typeof(AssemblyProductAttribute), false);
            for (int i = 0; i < assembles.Length; i++)
            {
                result = ((AssemblyProductAttribute)assembles[i]).Product;
                break; // только первый
            }

            return result;
        } // method: GetProductNameCore()

        #endregion
    }
}
