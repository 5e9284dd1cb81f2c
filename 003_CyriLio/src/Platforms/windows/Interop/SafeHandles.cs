using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace CyriLio.SafeHandles;

/// <summary>
/// Wraps a pseudo-handle such as the one GetCurrentProcess returns (-1). It stands for the calling
/// process or thread, is never closed, and only zero counts as invalid.
/// </summary>
[SupportedOSPlatform("windows")]
public sealed class SafePseudoHandle : SafeHandle
{
    public SafePseudoHandle(nint pseudoHandle) : base(nint.Zero, ownsHandle: false)
    {
        SetHandle(pseudoHandle);
    }

    public override bool IsInvalid => handle == nint.Zero;

    protected override bool ReleaseHandle() => true;
}
