using System;
using GaldaTix.Utils.Net;

namespace GaldaTix.Utils.Forms
{
    /// <summary>
    /// Данные события для фильтрации общих папок
    /// </summary>
    public class ShareBrowseDialogEventArgs : EventArgs
    {
        #region Initialize

        /// <summary>
        /// Создает экземпляр класса 
        /// </summary>
        /// <param name="share">экземпляр общего класса</param>
        public ShareBrowseDialogEventArgs(NetShare share)
        {
            if (share == null)
            {
                throw new ArgumentNullException("share");
            }

            Share = share;
        }
        #endregion

        #region Properties

        /// <summary>
        /// Общий доступ
        /// </summary>
        public NetShare Share { get; private set; }

        /// <summary>
        /// Получает или устаналивает значение, указывающее будет ли 
        /// общая папка исключена из списка
        /// </summary>
        public bool ExcludeShare { get; set; }

        #endregion
    }
}
