namespace TeldeTo.Cloud.TroubleshootCommands;

/// <summary>
/// The commands' settings; the program sets Overrides from its own settings before any command runs.
/// </summary>
public static class Settings
{
    public enum UpdateChannels
    {
        RELEASE,
        BETA,
        DEV
    }

    public static class Overrides
    {
        /// <summary>
        /// The program's update channel, matched to UpdateChannels by name.
        /// </summary>
        public static Enum? UpdateChannel { get; set; }
    }

    public static UpdateChannels UpdateChannel =>
        Overrides.UpdateChannel is { } channel && Enum.TryParse(channel.ToString(), out UpdateChannels value)
            ? value
            : UpdateChannels.RELEASE;
}
