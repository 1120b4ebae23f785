using System;
using System.Windows.Forms;

namespace GaldaTix.Utils.Forms
{
    /// <summary>
    /// Данный класс автоматически изменяет состояние указателя мыши для
    /// указанного элемента управления
    /// </summary>
    public sealed class WaitCursor : IDisposable
    {
        #region Constants and Fields

        /// <summary>
        /// Окно, для которого изменяются режимы курсора
        /// </summary>
        private readonly Control control;

        /// <summary>
        /// Значение, указывающее на то, что режим ожидания
        /// был установлен ранее
        /// </summary>
        private readonly bool useWaitCursor;

        #endregion


        #region Initialize

        /// <summary>
        /// Создает объект WaitCursor с заданным 
        /// окном, для которого необходимо поменять режим.
        /// </summary>
        /// <param name="control">указанное окно</param>
        public WaitCursor(Control control)
        {
            if (control == null)
            {
                throw new ArgumentNullException("control");
            }

            this.control = control;
            useWaitCursor = control.UseWaitCursor;
            if (!useWaitCursor)
            {
                control.UseWaitCursor = true;
                Cursor.Current = Cursors.WaitCursor;
            }

            Application.DoEvents();
        }
        #endregion

        #region Methods

        /// <summary>
        /// Немедленно устанавливает предыдущий внеший вид курсира 
        /// для окна, которое ассоциированно с данным экземпляром
        /// класса <see cref="WaitCursor"/>.
        /// </summary>
        public void Dispose()
        {
            if (!useWaitCursor)
            {
                control.UseWaitCursor = false;
            }

            Application.DoEvents();

            // оптимизация
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
