/*
 * Opens a descriptor for a path, read-only or read-write and optionally non-blocking, and wraps it
 * in a SafeFileHandle that closes the descriptor on dispose. When asked, it then turns off data
 * caching for that descriptor with fcntl.
 */
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using Microsoft.Win32.SafeHandles;

namespace CyriLio.Platforms.macos.Helpers;

[SupportedOSPlatform("macos")]
public static class Handles
{
    public static SafeFileHandle OpenHandle(string path, bool bypassCache = false, bool isReadOnly = true, bool isOverlappedIo = false)
    {
        // O_RDONLY is zero, so read-only adds no bits. O_NONBLOCK (4) is then ORed in, so
        // read-write with overlapped I/O gives 0x6, the value shown in the error message.
        Libc.OpenFlags openFlags = isReadOnly ? Libc.OpenFlags.O_RDONLY : Libc.OpenFlags.O_RDWR;
        if (isOverlappedIo)
        {
            openFlags |= Libc.OpenFlags.O_NONBLOCK;
        }

        // Open the file at the specified path.
        int fd = Libc.open(path, openFlags, 0);
        if (fd < 0)
        {
            throw new Win32Exception(
                Marshal.GetLastPInvokeError(),
                $"open('{path}', 0x{openFlags:X}) failed ({Marshal.GetLastPInvokeError()}): {Marshal.GetLastPInvokeErrorMessage()}");
        }
        SafeFileHandle fileHandle = new(fd, ownsHandle: true);

        if (bypassCache)
        {
            // https://opensource.apple.com/source/cl/cl-547.8/IOCDStorageFamily/IOCDMedia.cpp.auto.html
            // https://opensource.apple.com/source/xnu/xnu-201.8/bsd/man/man2/fcntl.2.auto.html
            int fcntlResult = Libc.fcntl(fd, Libc.FcntlCommand.F_NOCACHE, 1);
            if (fcntlResult == -1)
            {
                string error = Marshal.GetLastPInvokeErrorMessage();
                // The handle owns the descriptor, so disposing it closes the descriptor before the
                // exception leaves. The error text is captured first, so it describes the fcntl
                // failure.
                fileHandle.Dispose();
                throw new IOException("fcntl(F_NOCACHE) failed: " + error);
            }
        }
        return fileHandle;
    }
}
