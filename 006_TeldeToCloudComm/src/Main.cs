using BelviRo.OmniStore;
using TeldeTo.Cloud.Comm.Plumbing.Services;

namespace TeldeTo.Cloud.Comm;

/// <summary>
/// Process-wide services the Comm storables and view models reach: the host sets the store once it
/// is loaded, and may replace the advanced settings with its own.
/// </summary>
public static class Main
{
    public static Store Store { get; set; } = null!;

    public static IAdvancedSettings AdvancedSettings { get; set; } = new DefaultAdvancedSettings();
}
