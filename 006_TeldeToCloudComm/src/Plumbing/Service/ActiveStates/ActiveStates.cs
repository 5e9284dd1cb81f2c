/*
 * Combines several ActiveState instances into one flag that is true only when every registered
 * instance reports active, and announces changes through OnIsActiveChanged. Instances are
 * registered only in the constructor. Each instance's change event, like the Start call, requests
 * a throttled re-evaluation. That evaluation queries all instances together, swaps the stored flag
 * atomically and sends the message only when the flag flipped.
 */
using System.Collections.Immutable;
using BelviRo.Actions;
using BelviRo.Messaging;
using Serilog;

namespace TeldeTo.Cloud.Comm.Plumbing.Service.ActiveStates;

public class ActiveStates
{
    public readonly MessageSender<ActiveStates> OnIsActiveChanged = new("OnIsActiveChanged");

    public ActiveStates(params ActiveState[] activeStates)
    {
        _updateIsActiveAction = new(UpdateIsActiveAsync, 250, null);

        // Register the given ActiveState instances.
        foreach (var activeState in activeStates)
        {
            RegisterActiveState(activeState);
        }
    }

    internal void Start()
    {
        // Kick off an initial check.
        _updateIsActiveAction.CallThrottled();
    }

    /// <summary>
    /// Reads the int written by Interlocked.Exchange; it stays false until an evaluation finds
    /// every state active.
    /// </summary>
    public bool IsActive => Volatile.Read(ref _isActive) != 0;
    public IEnumerable<ActiveState> RegisteredActiveStates => _activeStates;

    private void RegisterActiveState(ActiveState activeState)
    {
        _activeStates = _activeStates.Add(activeState);

        // When it changes, kick off a sanity check.
        activeState.OnIsActiveChanged += ActiveState_OnIsActiveChanged;
    }

    private void ActiveState_OnIsActiveChanged(object? sender, EventArgs e)
    {
        // One of the ActiveState instances changed its active state.
        // Kick off a sanity check after the usual throttle delay.
        _updateIsActiveAction.CallThrottled();
    }

    private async Task UpdateIsActiveAsync()
    {
        try
        {
            var isActive = await GetIsActiveAsync() ? 1 : 0;
            // Exchange returns the previous value, so the message is sent only on a real
            // transition; since the flag starts at 0, the first evaluation sends it only when the
            // result is active.
            if (Interlocked.Exchange(ref _isActive, isActive) != isActive)
            {
                await OnIsActiveChanged.SendMessageAsync(this);
            }
        }
        catch (Exception ex)
        {
            // If a query throws, the flag is left unchanged; if the send throws, the flag has
            // already been swapped.
            _logger.Warning(ex, "Error updating active state.");
        }
    }

    private async Task<bool> GetIsActiveAsync()
    {
        // With no registered states All returns true, so the combined flag becomes active.
        return (await Task.WhenAll(from s in _activeStates select s.GetIsActiveAsync())).All(r => r);
    }

    private static readonly ILogger _logger = Log.ForContext<ActiveStates>();

    private int _isActive;

    private ImmutableList<ActiveState> _activeStates = ImmutableList<ActiveState>.Empty;
    private RepeatableAction _updateIsActiveAction;
}
