/*
 * Declares netapi32 return codes and the SHARE_INFO_502 layout, so that each entry of a level-502
 * share enumeration buffer can be marshalled into managed fields.
 */
using System;
using System.Runtime.InteropServices;

namespace GaldaTix.Utils
{
    /// <summary>
    /// Константы и структуры Win32 (netapi32).
    /// </summary>
    internal static class NativeMethods
    {
        public const int ERROR_SUCCESS = 0;
        /// <summary>
        /// ERROR_MORE_DATA means only part of the entries came back and enumeration can go on with
        /// the resume handle.
        /// </summary>
        public const int ERROR_MORE_DATA = 234;

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct SHARE_INFO_502
        {
            [MarshalAs(UnmanagedType.LPWStr)]
            public string shi502_netname;
            public uint shi502_type;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string shi502_remark;
            public int shi502_permissions;
            public uint shi502_max_uses;
            public uint shi502_current_uses;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string shi502_path;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string shi502_passwd;
            public int shi502_reserved;
            public IntPtr shi502_security_descriptor;

            /// <summary>
            /// Marshalled size of one entry, which is the byte distance between neighbouring
            /// entries in an unmanaged array of this struct.
            /// </summary>
            public static readonly int Size = Marshal.SizeOf(typeof(SHARE_INFO_502));
        }
    }
}
