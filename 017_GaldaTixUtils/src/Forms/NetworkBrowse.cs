/*
 * Shows a modal folder picker rooted at the shell's Network folder and keeps the chosen path in
 * SelectedPath. CommonDialog.ShowDialog calls RunDialog, which on Unix hands off to
 * FolderBrowserDialog and otherwise calls SHBrowseForFolder with BrowseCallbackProc attached. The
 * callback preselects SelectedPath when the dialog opens and enables OK only for items that have a
 * file-system path. The native memory and item lists taken during a run are released in
 * RunDialog's finally block, so the same object can be shown again after either outcome.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

namespace GaldaTix.Utils.Forms
{
    /// <summary>
    /// Диалог для выбора папки.
    /// </summary>
    public sealed class NetworkBrowse : CommonDialog
    {
        #region Constants

        // корневая папка "Сеть"
        private const int CsidlNetwork = 0x0012;

        // максимальная длина пути
        private const int MaxPath = 260;

        // флаги диалога: новый стиль без кнопки создания папки
        private const int BrowseFlags = 0x0040 | 0x0200;

        // сообщения обратного вызова
        private const int BffmInitialized = 1;
        private const int BffmSelChanged = 2;

        // сообщения диалогу
        private const int BffmEnableOk = 0x0400 + 101;
        private const int BffmSetSelectionW = 0x0400 + 103;

        #endregion

        #region Fields

        // обратный вызов
        private UnsafeNativeMethods.BrowseCallbackProc callback;

        // описание диалогового окна
        private string descriptionText;

        // выбранный путь
        private string selectedPath;

        #endregion

        #region Type initializer

        public NetworkBrowse()
        {
            Reset();
        }

        #endregion

        #region Properties

        /// <summary>
        /// Эта функция возвращает выбранный путь
        /// </summary>
        public string SelectedPath
        {
            get { return selectedPath; }
            // Null is stored as an empty string; BrowseCallbackProc reads Length without a null
            // check, so this keeps it from throwing.
            set { selectedPath = value ?? string.Empty; }
        }

        /// <summary>
        /// Описание диалога
        /// </summary>
        public string Description
        {
            get { return descriptionText; }
            set { descriptionText = value ?? string.Empty; }
        }
        #endregion

        #region Methods

        #region public

        public override void Reset()
        {
            selectedPath = string.Empty;
            descriptionText = string.Empty;
        }
        #endregion

        #region protected

        /// <summary>
        /// Запускает окно диалога выбора указанных настроек.
        /// </summary>
        /// <param name="hwndOwner">окно-владелец</param>
        /// <returns>true, если путь выбран</returns>
        protected override bool RunDialog(IntPtr hwndOwner)
        {
            // без shell32 (Mono на Linux) папку выбирают в FolderBrowserDialog
            if (Environment.OSVersion.Platform == PlatformID.Unix)
                return RunFolderBrowserDialog(hwndOwner);

            // указатель на корневую иерархию
            IntPtr rootItemIDListPtr = IntPtr.Zero;

            // получение корневой иерархии (Сеть)
            UnsafeNativeMethods.SHGetSpecialFolderLocation(hwndOwner, CsidlNetwork, ref rootItemIDListPtr);
            // The root item list fills pidlRoot; without it the dialog cannot be rooted at the
            // Network folder.
            if (rootItemIDListPtr == IntPtr.Zero)
                throw new InvalidOperationException("Ошибка получение корневого пути");

            // OleRequired initializes OLE on this thread and reports its apartment; the check runs
            // only while cross-thread call checking is on.
            if (Control.CheckForIllegalCrossThreadCalls && Application.OleRequired() != ApartmentState.STA)
                throw new ThreadStateException("Текущий поток должен быть STA");

            // Zero marks a handle as not yet allocated; the finally block frees only non-zero
            // ones, so an exception before an allocation leaves nothing to free.
            IntPtr result = IntPtr.Zero, pathBuffer = IntPtr.Zero, pathPtr = IntPtr.Zero;
            bool success = false;
            try
            {
                UnsafeNativeMethods.BROWSEINFO bInfo = new UnsafeNativeMethods.BROWSEINFO();

                int maxPathLen = MaxPath;
                // Each buffer holds MaxPath characters, e.g. 260 × 2 = 520 bytes where the system
                // character size is 2.
                pathBuffer = Marshal.AllocHGlobal(maxPathLen * Marshal.SystemDefaultCharSize);
                pathPtr = Marshal.AllocHGlobal(maxPathLen * Marshal.SystemDefaultCharSize);

                // Kept in a field so the delegate stays reachable while native code may call it
                // during SHBrowseForFolder; it is cleared again in finally.
                callback = BrowseCallbackProc;

                bInfo.pidlRoot = rootItemIDListPtr;
                bInfo.hwndOwner = hwndOwner;
                bInfo.pszDisplayName = pathBuffer;
                bInfo.lpszTitle = descriptionText;
                bInfo.ulFlags = BrowseFlags;
                bInfo.lpfn = callback;
                bInfo.lParam = IntPtr.Zero;
                bInfo.iImage = 0;

                // Blocks until the user closes the dialog; a zero result means cancel, and
                // SelectedPath then keeps its previous value.
                result = UnsafeNativeMethods.SHBrowseForFolder(bInfo);
                if (result != IntPtr.Zero)
                {
                    UnsafeNativeMethods.SHGetPathFromIDList(result, pathPtr);
                    selectedPath = Marshal.PtrToStringAuto(pathPtr);
                    success = true;
                }
            }
            finally
            {
                // Item lists come from the shell allocator and are returned to it, while the two
                // AllocHGlobal buffers go back through FreeHGlobal.
                UnsafeNativeMethods.IMalloc pMalloc = GetSHMalloc();

                //
                // необходимо обметить RootItemIDList
                pMalloc.Free(rootItemIDListPtr);
                if (result != IntPtr.Zero)
                {
                    pMalloc.Free(result);
                }

                if (pathPtr != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(pathPtr);
                }

                if (pathBuffer != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(pathBuffer);
                }

                callback = null;
            }

            return success;
        }
        #endregion

        #region private

        /// <summary>
        /// Seeds the managed dialog with the current path and description, and changes SelectedPath
        /// only when the user confirms with OK.
        /// </summary>
        private bool RunFolderBrowserDialog(IntPtr hwndOwner)
        {
            using (FolderBrowserDialog dialog = new FolderBrowserDialog { SelectedPath = selectedPath, Description = descriptionText })
            {
                if (dialog.ShowDialog(Control.FromHandle(hwndOwner)) != DialogResult.OK)
                    return false;
                selectedPath = dialog.SelectedPath;
                return true;
            }
        }

        /// <summary>
        /// Receives shell notifications for the open dialog; hwnd is the dialog window, and any
        /// message other than the two handled ones is ignored.
        /// </summary>
        private int BrowseCallbackProc(IntPtr hwnd, int msg, IntPtr lParam, IntPtr lpData)
        {
            switch (msg)
            {
                case BffmInitialized:
                    if (selectedPath.Length != 0)
                    {
                        // The argument 1 marks the last parameter as a path string rather than an
                        // item list, so the stored path is preselected as the tree opens.
                        UnsafeNativeMethods.SendMessage(new HandleRef(null, hwnd), BffmSetSelectionW, 1, selectedPath);
                    }
                    break;

                case BffmSelChanged:
                    IntPtr pidl = lParam;
                    if (pidl != IntPtr.Zero)
                    {
                        // A scratch buffer used only to test whether the new selection has a
                        // file-system path; it is freed before the dialog is messaged.
                        IntPtr pathPtr = Marshal.AllocHGlobal(MaxPath * Marshal.SystemDefaultCharSize);
                        bool path = UnsafeNativeMethods.SHGetPathFromIDList(pidl, pathPtr);
                        Marshal.FreeHGlobal(pathPtr);
                        // OK is enabled when the path lookup succeeds and disabled otherwise, so
                        // an item with no file-system path cannot be confirmed.
                        UnsafeNativeMethods.SendMessage(new HandleRef(null, hwnd), BffmEnableOk, 0, ((path != false) ? 1 : 0));
                    }
                    break;
            }
            return 0;
        }

        /// <summary>
        /// Создает
        /// </summary>
        /// <returns>распределитель памяти оболочки</returns>
        private static UnsafeNativeMethods.IMalloc GetSHMalloc()
        {
            // SHGetMalloc fills the one-element array, whose slot 0 then holds the shell allocator
            // used to free item lists.
            UnsafeNativeMethods.IMalloc[] resultMemoryAllocator = new UnsafeNativeMethods.IMalloc[1];
            UnsafeNativeMethods.SHGetMalloc(resultMemoryAllocator);
            return resultMemoryAllocator[0];
        }
        #endregion

        #endregion
    }
}
