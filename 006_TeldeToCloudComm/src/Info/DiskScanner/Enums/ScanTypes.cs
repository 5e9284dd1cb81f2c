/*
 * Lists four scan kinds with fixed integer values zero to three.
 */
#nullable enable

namespace TeldeTo.Cloud.Comm.Info.DiskScanner.Enums;

public enum ScanTypes
{
    Auto                  = 0,
    Manual                = 1,
    ForceRecheckReadable  = 2,
    ForceRecheckReadableNow = 3,
}
