/*
 * Holds no resources of its own. Construction creates the disposal helper, Dispose forwards to it,
 * and both dispose hooks are empty.
 */
using BelviRo.Disposable;

namespace TeldeTo.Cloud.ClientLibrary.Service;

public class TestService : IDisposableSafe
{
    DisposableSafe _disposableSafe;
    private static Serilog.ILogger _trace = Serilog.Log.ForContext<TestService>();

    internal TestService()
    {
        _disposableSafe = new(this);
    }
    public void Dispose()
    {
        _disposableSafe.Dispose();
    }
    public void DisposeManaged()
    {
    }
    public void DisposeNative()
    {
    }
}
