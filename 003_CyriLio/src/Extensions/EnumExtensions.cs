namespace CyriLio;

public static class EnumExtensions
{
    /// <summary>True when every bit of flag is set in value (Enum.HasFlag).</summary>
    public static bool IsFlagSet<T>(this T value, T flag) where T : struct, Enum => value.HasFlag(flag);
}
