using System;
using System.Windows.Forms;

namespace GaldaTix.Utils.Forms
{
    /// <summary>
    /// Методы расширения для формы
    /// </summary>
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static class FormExtension
    {
        #region Methods

        /// <summary>
        /// Показывает информационное сообщение
        /// </summary>
        /// <param name="owner">окно-владелец</param>
        /// <param name="message">сообщение</param>
        public static void InfoBox(this IWin32Window owner, string message)
        {
            MessageBox.Show(owner, message, FormDataSlot.GetProductName(), MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
        }

        /// <summary>
        /// Показывает информационное сообщение
        /// </summary>
        /// <param name="owner">окно-владелец</param>
        /// <param name="format">формат</param>
        /// <param name="args">аргументы</param>
        public static void InfoBox(this IWin32Window owner, string format, params object[] args)
        {
            string text = String.Format(format, args);
            MessageBox.Show(owner, text, FormDataSlot.GetProductName(), MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
        }

        /// <summary>
        /// Диалоговое окно с переспросом
        /// </summary>
        /// <param name="owner">окно-владелец</param>
        /// <param name="question">вопрос</param>
        /// <param name="caption">Заголовок</param>
        /// <returns>результат выбора</returns>
        public static DialogResult AskBoxYesNo(this IWin32Window owner, string question, string caption)
        {
            return MessageBox.Show(owner, question, caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
        }

        /// <summary>
        /// Диалоговое окно с переспросом
        /// </summary>
        /// <param name="owner">окно-владелец</param>
        /// <param name="question">вопрос</param>
        /// <param name="caption">Заголовок</param>
        /// <returns>результат выбора</returns>
        public static DialogResult AskBoxYesNoCancel(this IWin32Window owner, string question, string caption)
        {
            return MessageBox.Show(owner, question, caption, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
        }

        /// <summary>
        /// Диалоговое окно с переспросом
        /// </summary>
        /// <param name="owner">окно-владелец</param>
        /// <param name="question">вопрос</param>
        /// <returns>результат выбора</returns>
        public static DialogResult AskBoxYesNo(this IWin32Window owner, string question)
        {
            return MessageBox.Show(owner, question, FormDataSlot.GetProductName(), MessageBoxButtons.YesNo, MessageBoxIcon.Question);
        }

        /// <summary>
        /// Диалоговое окно с переспросом
        /// </summary>
        /// <param name="owner">окно-владелец</param>
        /// <param name="question">вопрос</param>
        /// <returns>результат выбора</returns>
        public static DialogResult AskBoxYesNoCancel(this IWin32Window owner, string question)
        {
            return MessageBox.Show(owner, question, FormDataSlot.GetProductName(), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
        }

        /// <summary>
        /// Показывает окно с предупреждением
        /// </summary>
        /// <param name="owner">окно владелец</param>
        /// <param name="errorMessage">сообщение об ошибке</param>
        /// <param name="caption">Заголовок</param>
        public static void ErrorBox(this IWin32Window owner, string errorMessage, string caption)
        {
            MessageBox.Show(owner, errorMessage, caption, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        /// <summary>
        /// Показывает окно с предупреждением об исключении
        /// </summary>
        /// <param name="owner">окно, вызвавшее диалоговое окно</param>
        /// <param name="errorMessage">сообщение об ошибке</param>        
        /// <param name="caption">Заголовок</param>
        /// <param name="exception">причина исключения </param>
        public static void ErrorBox(
            this IWin32Window owner,
            string errorMessage,
            string caption,
            Exception exception)
        {
            String builder = String.Format("{0}\n{1}", errorMessage, exception.Message);
            MessageBox.Show(owner, builder, caption, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        /// <summary>
        /// Показывает окно с предупреждением
        /// </summary>
        /// <param name="owner">окно владелец</param>
        /// <param name="errorMessage">сообщение об ошибке</param>
        public static void ErrorBox(this IWin32Window owner, string errorMessage)
        {
            MessageBox.Show(owner, errorMessage, FormDataSlot.GetProductName(), MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        /// <summary>
        /// Показывает окно с предупреждением об исключении
        /// </summary>
        /// <param name="owner">окно, вызвавшее диалоговое окно</param>
        /// <param name="errorMessage">сообщение об ошибке</param>
        /// <param name="exception">причина исключения </param>
        public static void ErrorBox(this IWin32Window owner, string errorMessage, Exception exception)
        {
            String builder = String.Format("{0}\n{1}", errorMessage, exception.Message);
            MessageBox.Show(owner, builder, FormDataSlot.GetProductName(), MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        /// <summary>
        /// Выводит диалоговое окно предупреждения
        /// </summary>
        /// <param name="owner">окно владелец</param>
        /// <param name="message">сообщение</param>
        public static void WarningBox(this IWin32Window owner, string message)
        {
            MessageBox.Show(owner, message, FormDataSlot.GetProductName(), MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }

        /// <summary>
        /// Выводит диалоговое окно предупреждения
        /// </summary>
        /// <param name="owner">окно владелец</param>
        /// <param name="format">формат</param>
        /// <param name="args">аргументы</param>
        public static void WarningBox(this IWin32Window owner, string format, params object[] args)
        {
            string text = String.Format(format, args);
            MessageBox.Show(owner, text, FormDataSlot.GetProductName(), MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }
        #endregion
    }
}
