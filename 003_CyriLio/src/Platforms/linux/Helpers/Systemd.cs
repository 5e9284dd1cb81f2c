/*
 * Looks up sockets handed over by systemd socket activation, by name. The first ActivateSocket
 * call parses LISTEN_PID, LISTEN_FDS and LISTEN_FDNAMES once. It maps each name to its inherited
 * descriptor, marks every descriptor close-on-exec, and then clears the three variables whether
 * parsing succeeded or not. Later calls only read the cached map.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using System.Threading;

namespace CyriLio.Platforms.linux.Helpers;

[SupportedOSPlatform("linux")]
public static class Systemd
{
    /// <summary>
    /// Inherited descriptors start right after standard input, output and error.
    /// </summary>
    private const int FirstActivationDescriptor = 3;
    /// <summary>
    /// In this Lazy mode a factory exception is cached too, so once parsing fails, every later
    /// ActivateSocket call rethrows it.
    /// </summary>
    private static readonly Lazy<IReadOnlyDictionary<string, ulong>> ActivationDescriptors =
        new(CaptureActivationDescriptors, LazyThreadSafetyMode.ExecutionAndPublication);

    public static ulong ActivateSocket(string name)
    {
        ArgumentException.ThrowIfNullOrWhiteSpace(name);

        if (!ActivationDescriptors.Value.TryGetValue(name, out var fileDescriptor))
        {
            throw new InvalidOperationException(
                $"systemd did not provide a socket descriptor named '{name}'.");
        }

        return fileDescriptor;
    }

    private static IReadOnlyDictionary<string, ulong> CaptureActivationDescriptors()
    {
        try
        {
            var processId = Environment.GetEnvironmentVariable("LISTEN_PID");
            // NumberStyles.None rejects signs and whitespace, and a missing variable fails
            // TryParse, so only the exact current process id is accepted.
            if (!int.TryParse(processId, NumberStyles.None, CultureInfo.InvariantCulture, out var activatedProcessId) ||
                activatedProcessId != Environment.ProcessId)
            {
                throw new InvalidOperationException(
                    $"LISTEN_PID must identify the current process ({Environment.ProcessId}).");
            }

            var descriptorCountText = Environment.GetEnvironmentVariable("LISTEN_FDS");
            // The upper bound keeps 3 plus the last index within int; zero or a missing value is
            // rejected.
            if (!int.TryParse(descriptorCountText, NumberStyles.None, CultureInfo.InvariantCulture, out var descriptorCount) ||
                descriptorCount <= 0 ||
                descriptorCount >
                int.MaxValue - FirstActivationDescriptor)
            {
                throw new InvalidOperationException(
                    "LISTEN_FDS must contain a positive descriptor count.");
            }

            var descriptorNamesText = Environment.GetEnvironmentVariable("LISTEN_FDNAMES");
            if (string.IsNullOrEmpty(descriptorNamesText))
            {
                throw new InvalidOperationException(
                    "LISTEN_FDNAMES is required for named socket activation.");
            }

            // Names pair with descriptors by position: LISTEN_FDS=2 and LISTEN_FDNAMES=web:admin
            // map web to 3 and admin to 4, while an empty segment such as a::b is rejected.
            var descriptorNames = descriptorNamesText.Split(':');
            if (descriptorNames.Length != descriptorCount ||
                descriptorNames.Any(string.IsNullOrWhiteSpace))
            {
                throw new InvalidOperationException(
                    "LISTEN_FDNAMES must contain one non-empty name for every inherited descriptor.");
            }

            var descriptors = new Dictionary<string, ulong>(StringComparer.Ordinal);
            for (var index = 0; index < descriptorCount; index++)
            {
                var name = descriptorNames[index];
                if (descriptors.ContainsKey(name))
                {
                    throw new InvalidOperationException(
                        $"systemd provided duplicate socket descriptors named '{name}'.");
                }

                var fileDescriptor = checked(FirstActivationDescriptor + index);
                // Close-on-exec stops these sockets from leaking into child processes this program
                // starts.
                SetCloseOnExec(fileDescriptor);
                descriptors.Add(name, checked((ulong)fileDescriptor));
            }

            return descriptors;
        }
        finally
        {
            // Clearing keeps child processes from seeing activation variables meant for this
            // process.
            Environment.SetEnvironmentVariable("LISTEN_PID", null);
            Environment.SetEnvironmentVariable("LISTEN_FDS", null);
            Environment.SetEnvironmentVariable("LISTEN_FDNAMES", null);
        }
    }

    private static void SetCloseOnExec(int socketDescriptor)
    {
        // Reading the flags first and OR-ing in CLOEXEC keeps the descriptor's other flags intact.
        var flags = Libc.fcntl(socketDescriptor, Libc.F.GETFD);
        if (flags < 0)
        {
            throw CreateDescriptorException(socketDescriptor, operation: "read");
        }

        if (Libc.fcntl(socketDescriptor, Libc.F.SETFD, flags | Libc.FD.CLOEXEC) < 0)
        {
            throw CreateDescriptorException(socketDescriptor, operation: "set");
        }
    }

    private static InvalidOperationException CreateDescriptorException(
        int socketDescriptor,
        string operation)
    {
        // Called right after the failing fcntl, so the last P/Invoke error still belongs to it.
        var errorCode = Marshal.GetLastPInvokeError();
        return new InvalidOperationException(
            $"Failed to {operation} flags for inherited socket descriptor {socketDescriptor}. " +
            $"(ErrorCode={errorCode}, Error={new Win32Exception(errorCode).Message})");
    }
}
