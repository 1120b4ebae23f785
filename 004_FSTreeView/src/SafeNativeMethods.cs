/*
 * Win32 constants and marshalled structures for a tree view's state images and hit testing, and
 * for shell file icons. Only declarations are here; the calls that use them are made elsewhere.
 */
using System;
using System.Runtime.InteropServices;

namespace FSTreeView
{
    internal static class SafeNativeMethods
    {
        public const UInt32 TVIF_STATE = 0x0008;
        public const UInt32 TVIF_HANDLE = 0x0010;
        /// <summary>
        /// The state image index occupies bits 12 to 15 of an item's state, so index n is stored as
        /// n &lt;&lt; 12; for example, index 2 gives 0x2000.
        /// </summary>
        public const UInt32 TVIS_STATEIMAGEMASK = 0xF000;

        /// <summary>
        /// Tree view messages are offsets from TV_FIRST; for example, TVM_SETITEM is 0x1100 + 13 =
        /// 0x110D.
        /// </summary>
        public const UInt32 TV_FIRST = 0x1100;
        public const UInt32 TVM_SETIMAGELIST = TV_FIRST + 9;
        public const UInt32 TVM_SETITEM = TV_FIRST + 13;
        public const UInt32 TVM_HITTEST = TV_FIRST + 17;
        public const UInt32 TVSIL_STATE = 2;
        public const UInt32 TVHT_ONITEMSTATEICON = 0x0040;

        public const UInt32 SHGFI_SMALLICON = 0x000000001;
        public const UInt32 SHGFI_ICON = 0x000000100;

        /// <summary>
        /// The Ansi layout inlines the two strings as fixed buffers of 260 and 80 characters,
        /// matching the ANSI form of the shell's file info record.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
        public struct SHFILEINFO
        {
            public IntPtr hIcon;
            public int iIcon;
            public UInt32 dwAttributes;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
            public String szDisplayName;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 80)]
            public String szTypeName;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct TVITEM
        {
            public UInt32 mask;
            public IntPtr hItem;
            public UInt32 state;
            public UInt32 stateMask;
            public IntPtr pszText;
            public int cchTextMax;
            public int iImage;
            public int iSelectedImage;
            public int cChildren;
            public IntPtr lParam;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct POINT
        {
            public int X;
            public int Y;
        }

        /// <summary>
        /// The caller fills pt in client coordinates before the hit test, and the control returns
        /// flags and hItem; TVHT_ONITEMSTATEICON in flags marks a click on the state image.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct TVHITTESTINFO
        {
            public POINT pt;
            public UInt32 flags;
            public IntPtr hItem;
        }
    }
}
