namespace TeldeTo.Cloud.Comm.Plumbing.Service.ActiveStates;

/// <summary>
/// Active while the service is running; the service reports each step of its lifecycle through
/// <see cref="SetState"/>.
/// </summary>
public class ServiceLifecycleActiveState : ActiveState
{
    public enum ServiceLifecycleStates
    {
        NotRunning,
        Initializing,
        Starting,
        Running,
        Exiting
    }

    private readonly object _lock = new();

    public ServiceLifecycleStates CurrentState { get; private set; }

    /// <summary>
    /// The error that stopped the last start, or null.
    /// </summary>
    public Exception? StartError { get; private set; }

    /// <summary>
    /// Records the new state (and the start error, if the start failed); raises OnIsActiveChanged
    /// only when either changes.
    /// </summary>
    public void SetState(ServiceLifecycleStates state, Exception? startError = null)
    {
        lock (_lock)
        {
            if (CurrentState == state && StartError == startError)
                return;

            CurrentState = state;
            StartError = startError;
        }

        RaiseIsActiveChanged();
    }

    public override Task<bool> GetIsActiveAsync() => Task.FromResult(CurrentState == ServiceLifecycleStates.Running);
}
