/*
 * Binds the C runtime's memcmp and memset with the cdecl convention for comparing and filling raw
 * unmanaged memory through pointers.
 */
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using Microsoft.Win32.SafeHandles;
using static CyriLio.CfgMgr32;

namespace CyriLio
{
    [SupportedOSPlatform("windows")]
    public static class Crt
    {
        /// <summary>
        /// Returns 0 when the first count bytes are equal; otherwise the sign tells which byte
        /// sequence compares lower.
        /// </summary>
        [DllImport("msvcrt.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = false)]
        public static extern unsafe int memcmp(byte* b1, byte* b2, ulong count);

        [DllImport("msvcrt.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = false)]
        public static extern unsafe void* memset(void* ptr, int value, ulong count);
    }
}
