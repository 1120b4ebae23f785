/*
 * Declares the Win32 entry points the tree uses: SHGetFileInfo to get folder icons, DestroyIcon to
 * free the icon handle it returns, and three SendMessage overloads that differ only in how lParam
 * is marshalled. The ref struct overloads let the control read a TVITEM and write hit-test results
 * back into a TVHITTESTINFO.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;

namespace FSTreeView
{
    [SuppressUnmanagedCodeSecurity()]
    internal static class UnsafeNativeMethods
    {
        [DllImport("shell32.dll")]
        public static extern IntPtr SHGetFileInfo(String pszPath, UInt32 dwFileAttributes,
            ref SafeNativeMethods.SHFILEINFO psfi, UInt32 cbSizeFileInfo, UInt32 uFlags);

        [DllImport("user32.dll")]
        public static extern IntPtr SendMessage(IntPtr hwnd, UInt32 wMsg, UInt32 wParam, IntPtr lParam);

        // It is important to have IntPtr for first parameter so that marshaler can pass TreeNode window handle.
        [DllImport("user32.dll")]
        public static extern IntPtr SendMessage(IntPtr hwnd, UInt32 wMsg, UInt32 wParam,
            ref SafeNativeMethods.TVITEM lParam);

        [DllImport("user32.dll")]
        public static extern IntPtr SendMessage(IntPtr hwnd, UInt32 wMsg, UInt32 wParam,
            ref SafeNativeMethods.TVHITTESTINFO lParam);

        [DllImport("user32.dll")]
        [return: MarshalAs(UnmanagedType.Bool)]
        public static extern bool DestroyIcon(IntPtr hIcon);
    }
}
