/*
 * Shared Win32 constants: a 260-character path length and the message-only window parent handle
 * value.
 */
using System;
using System.Runtime.Versioning;

namespace CyriLio
{
    [SupportedOSPlatform("windows")]
    public static class Windef
    {
        public const int MAX_PATH = 260;

        public static class HWND
        {
            public static readonly nint MESSAGE = new nint(-3);
        }
    }
}
