namespace TeldeTo.Cloud.Comm.Plumbing.Service.ActiveStates;

/// <summary>
/// One condition of <see cref="ActiveStates"/>: it reports whether it is active and raises
/// <see cref="OnIsActiveChanged"/> when that may have changed.
/// </summary>
public abstract class ActiveState
{
    public event EventHandler? OnIsActiveChanged;

    public abstract Task<bool> GetIsActiveAsync();

    protected void RaiseIsActiveChanged() => OnIsActiveChanged?.Invoke(this, EventArgs.Empty);
}
