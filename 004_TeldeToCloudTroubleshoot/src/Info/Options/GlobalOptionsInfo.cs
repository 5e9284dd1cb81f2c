/*
 * Holds the two global command-line values, update channel and no-mutex flag. They are either left
 * at their defaults or read from a System.CommandLine parse result.
 */
using System.CommandLine;

namespace TeldeTo.Cloud.Troubleshoot.Info.Options;

internal class GlobalOptionsInfo
{
    public Settings.UpdateChannels? UpdateChannel { get; init; }
    public bool NoMutex { get; init; }

    public GlobalOptionsInfo()
    {
    }

    public GlobalOptionsInfo(
        Option<Settings.UpdateChannels?> updateChannelOption,
        Option<bool> noMutexOption,
        ParseResult parseResult)
    {
        UpdateChannel = parseResult.GetValue(updateChannelOption);
        NoMutex = parseResult.GetValue(noMutexOption);
    }
}
