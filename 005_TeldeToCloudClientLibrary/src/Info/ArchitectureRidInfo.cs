/*
 * Works out a runtime identifier string for the current OS and processor architecture once, and
 * shares it through the static Current instance. Windows has three supported architectures, while
 * Linux and macOS each have two (x64 and Arm64). Any other combination throws
 * PlatformNotSupportedException from the private constructor. Because the constructor runs from a
 * static initializer, that failure surfaces as a TypeInitializationException on first use of the
 * class.
 */
namespace TeldeTo.Cloud.ClientLibrary.Info
{
  using System;
  using System.Diagnostics;

  [DebuggerDisplay($"{{{nameof(Rid)}}}")]
  internal class ArchitectureRidInfo
  {
    /// <summary>
    /// Built once when the type initializes. Nothing else can construct an instance because the
    /// constructor is private.
    /// </summary>
    public static ArchitectureRidInfo Current { get; } = new ArchitectureRidInfo();

    public String Rid { get; init; }

    private ArchitectureRidInfo()
    {
      if (OperatingSystem.IsLinux())
      {
        switch (System.Runtime.InteropServices.RuntimeInformation.OSArchitecture)
        {
          case System.Runtime.InteropServices.Architecture.X64:
            this.Rid = "linux-x64";
            break;
          case System.Runtime.InteropServices.Architecture.Arm64:
            this.Rid = "linux-arm64";
            break;
          default:
            // On Linux, architectures such as x86 or Arm are rejected.
            throw new PlatformNotSupportedException();
        }
      }
      else if (OperatingSystem.IsWindows())
      {
        switch (System.Runtime.InteropServices.RuntimeInformation.OSArchitecture)
        {
          case System.Runtime.InteropServices.Architecture.X64:
            this.Rid = "win-x64";
            break;
          case System.Runtime.InteropServices.Architecture.X86:
            this.Rid = "win-x86";
            break;
          case System.Runtime.InteropServices.Architecture.Arm64:
            this.Rid = "win-arm64";
            break;
          default:
            // On Windows, Arm and other non-listed architectures are rejected.
            throw new PlatformNotSupportedException();
        }
      }
      else if (OperatingSystem.IsMacOS())
      {
        switch (System.Runtime.InteropServices.RuntimeInformation.OSArchitecture)
        {
          case System.Runtime.InteropServices.Architecture.X64:
            this.Rid = "osx-x64";
            break;
          case System.Runtime.InteropServices.Architecture.Arm64:
            this.Rid = "osx-arm64";
            break;
          default:
            throw new PlatformNotSupportedException();
        }
      }
      else
      {
        // FreeBSD, Android and other operating systems are not mapped.
        throw new PlatformNotSupportedException();
      }
    }

    /// <summary>
    /// Lets the instance be passed wherever a string is expected, for example
    /// ArchitectureRidInfo.Current yielding "win-x64" on 64-bit Windows.
    /// </summary>
    public static implicit operator String(ArchitectureRidInfo info) => info.Rid;

    public override String ToString()
    {
      return this.Rid;
    }
  }
}
