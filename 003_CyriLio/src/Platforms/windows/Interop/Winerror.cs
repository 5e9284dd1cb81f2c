namespace CyriLio;

/// <summary>
/// The system error codes of winerror.h that the helpers compare against.
/// </summary>
public static partial class Winerror
{
    public const int ERROR_INSUFFICIENT_BUFFER = 122;
    public const int ERROR_MORE_DATA = 234;
    public const int ERROR_NO_MORE_ITEMS = 259;
}
