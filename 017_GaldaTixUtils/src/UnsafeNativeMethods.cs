/*
 * Declares the native calls behind a folder-browse dialog (shell32, its allocator, and user32
 * messages), security descriptor checks (advapi32) and share enumeration (netapi32). All members
 * are plain extern declarations, except GetTickCount, which is computed in managed code.
 * NetShareEnum returns a buffer that must be released with NetApiBufferFree.
 */
using System;
using System.Runtime.InteropServices;

namespace GaldaTix.Utils
{
    /// <summary>
    /// Вызовы Win32: shell32 и user32 (выбор сетевой папки), advapi32 (дескриптор безопасности),
    /// netapi32 (список общих ресурсов).
    /// </summary>
    internal static class UnsafeNativeMethods
    {
        /// <summary>
        /// Callback the folder dialog sends its messages to; lpData carries BROWSEINFO.lParam.
        /// </summary>
        public delegate int BrowseCallbackProc(IntPtr hwnd, int msg, IntPtr lParam, IntPtr lpData);

        /// <summary>
        /// Declared as a class, so the marshaller passes it by reference, which matches the pointer
        /// SHBrowseForFolder expects.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        public class BROWSEINFO
        {
            public IntPtr hwndOwner;
            public IntPtr pidlRoot;
            public IntPtr pszDisplayName;
            public string lpszTitle;
            public int ulFlags;
            /// <summary>
            /// Only a function pointer reaches native code, so the delegate must stay referenced
            /// while the dialog is open.
            /// </summary>
            public BrowseCallbackProc lpfn;
            public IntPtr lParam;
            public int iImage;
        }

        /// <summary>
        /// The shell's task allocator; item ID lists returned by the shell calls are released
        /// through its Free.
        /// </summary>
        [ComImport, Guid("00000002-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
        public interface IMalloc
        {
            [PreserveSig]
            IntPtr Alloc(int cb);

            [PreserveSig]
            IntPtr Realloc(IntPtr pv, int cb);

            [PreserveSig]
            void Free(IntPtr pv);

            [PreserveSig]
            int GetSize(IntPtr pv);

            [PreserveSig]
            int DidAlloc(IntPtr pv);

            [PreserveSig]
            void HeapMinimize();
        }

        [DllImport("shell32.dll")]
        public static extern int SHGetSpecialFolderLocation(IntPtr hwnd, int csidl, ref IntPtr ppidl);

        [DllImport("shell32.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr SHBrowseForFolder([In] BROWSEINFO lpbi);

        [DllImport("shell32.dll", CharSet = CharSet.Auto)]
        public static extern bool SHGetPathFromIDList(IntPtr pidl, IntPtr pszPath);

        /// <summary>
        /// The allocator comes back through a one-element array.
        /// </summary>
        [DllImport("shell32.dll")]
        public static extern int SHGetMalloc([Out, MarshalAs(UnmanagedType.LPArray)] IMalloc[] ppMalloc);

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr SendMessage(HandleRef hWnd, int msg, int wParam, string lParam);

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr SendMessage(HandleRef hWnd, int msg, int wParam, int lParam);

        [DllImport("advapi32.dll", SetLastError = true)]
        public static extern bool IsValidSecurityDescriptor(IntPtr pSecurityDescriptor);

        [DllImport("advapi32.dll", SetLastError = true)]
        public static extern int GetSecurityDescriptorLength(IntPtr pSecurityDescriptor);

        /// <summary>
        /// The level selects the entry structure (502 matches SHARE_INFO_502); resumeHandle
        /// continues the listing after ERROR_MORE_DATA.
        /// </summary>
        [DllImport("netapi32.dll", CharSet = CharSet.Unicode)]
        public static extern int NetShareEnum(string serverName, int level, out IntPtr bufPtr, int prefMaxLen,
            out int entriesRead, out int totalEntries, ref int resumeHandle);

        [DllImport("netapi32.dll")]
        public static extern int NetApiBufferFree(IntPtr buffer);

        /// <summary>
        /// Миллисекунды с момента запуска системы, как GetTickCount из kernel32
        /// (Environment.TickCount дает то же значение и под Windows, и под Mono).
        /// </summary>
        public static uint GetTickCount()
        {
            // TickCount is signed and turns negative after about 24.9 days of uptime; the
            // unchecked cast keeps its bits, so the value wraps like GetTickCount, e.g. -1 becomes
            // 4294967295.
            return unchecked((uint)Environment.TickCount);
        }
    }
}
