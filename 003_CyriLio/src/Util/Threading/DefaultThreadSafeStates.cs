namespace CyriLio.Util.Threading;

/// <summary>
/// The states of a ThreadSafeStatesDefault.
/// </summary>
public enum DefaultThreadSafeStates
{
    Inactive,
    Active,
    Disposing,
    Disposed,
}
