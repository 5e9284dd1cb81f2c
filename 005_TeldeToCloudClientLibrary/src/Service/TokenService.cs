/*
 * Keeps one API token alive while the shared connect info says the client is connected, and writes
 * the token's errors back into that info. The ApiToken setter moves event subscriptions from the
 * old token to the new one, starts it and copies its secrets into the client settings. Changes to
 * the connect item drive the lifecycle: a disconnect request unlinks the app, a lost connection
 * disposes the token, and Connected() swaps in a fresh token built from the stored secret.
 */
using BelviRo.Disposable;
using BelviRo.OmniStore.Accessors;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using System.Security;

namespace TeldeTo.Cloud.ClientLibrary.Service;

class TokenService : IDisposableSafe
{
    private object _tokenLock = new();
    private Api.Base.Token _apiToken;
    public Api.Base.Token ApiToken
    {
        get
        {
            lock (_tokenLock)
                return _apiToken;
        }
        // Takes no lock itself. Callers replacing a live token hold _tokenLock, and the reentrant
        // lock still lets them read the getter meanwhile.
        private set
        {
            if (_apiToken != null)
            {
                _apiToken.SecretUpdated -= _apiToken_SecretUpdated;
                _apiToken.ExceptionRaised -= _apiToken_ExceptionRaised;
                _apiToken.SecurityExceptionRaised -= _apiToken_SecurityExceptionRaised;
            }

            _apiToken = value;

            if (_apiToken != null)
            {
                _apiToken.SecretUpdated += _apiToken_SecretUpdated;
                _apiToken.ExceptionRaised += _apiToken_ExceptionRaised;
                _apiToken.SecurityExceptionRaised += _apiToken_SecurityExceptionRaised;

                _apiToken.Start();

                // Seeds the client settings now; later refreshes arrive through the SecretUpdated
                // handler.
                CyleNor.Client.Settings.AccessToken = _apiToken.Secret.AccessToken;
                CyleNor.Client.Settings.RefreshToken = _apiToken.Secret.RefreshToken;
            }
        }
    }
    SingleItem<Comm.Info.ConnectInfo> _connectInfo;
    SingleItem<Comm.Info.SecretInfo> _secretInfo;
    DisposableSafe _disposableSafe;
    private Serilog.ILogger _trace = Serilog.Log.ForContext<TokenService>();

    private void _apiToken_SecretUpdated(object sender, Api.Base.Token.SecretInfo e)
    {
        using (Main.Store.UsingLockContext())
        {
            _connectInfo.Item.IsTokenError = false;
            _connectInfo.Item.TokenErrorMessage = null;

            CyleNor.Client.Settings.AccessToken = e.AccessToken;
            CyleNor.Client.Settings.RefreshToken = e.RefreshToken;
        }
    }
    private void _apiToken_SecurityExceptionRaised(object sender, SecurityException e)
    {
        using var lc = Main.Store.UsingLockContext();
        // A security failure also marks the connection as down, which the general exception
        // handler below does not do.
        _connectInfo.Item.IsTokenError = true;
        _connectInfo.Item.TokenErrorType = Comm.Info.ServiceStatusInfo.ErrorTypes.Security;
        _connectInfo.Item.TokenErrorMessage = e.Message;
        _connectInfo.Item.IsConnected = false;
    }
    private void _apiToken_ExceptionRaised(object sender, Exception e)
    {
        using var lc = Main.Store.UsingLockContext();

        _connectInfo.Item.IsTokenError = true;
        _connectInfo.Item.TokenErrorMessage = e.Message;
        _connectInfo.Item.TokenErrorType = e.GetServiceStatusErrorType();
    }

    public TokenService()
    {
        _disposableSafe = new(this);
        _connectInfo = new(Main.Store, lockResource: false);
        _connectInfo.Changed += _connectInfo_Changed;
        _secretInfo = new(Main.Store, lockResource: false);

        // When the store already reports a connection at startup, stale token errors are cleared
        // and a token is built from the stored secret.
        if (_connectInfo.Item.IsConnected)
        {
            using (Main.Store.UsingLockContext())
            {
                _connectInfo.Item.IsTokenError = false;
                _connectInfo.Item.TokenErrorMessage = null;
            }

            ApiToken = new(_secretInfo.Item);
        }
    }

    private void _connectInfo_Changed(SingleItem<Comm.Info.ConnectInfo> TheSender, ChangedEventArgs ea)
    {
        // A disconnect request first unlinks the app if a token exists, then resets the flag and
        // marks the connection as down.
        if (_connectInfo.Item.IsDisconnecting)
        {
            if (ApiToken != null)
                Disconnecting();
            _connectInfo.Item.IsDisconnecting = false;

            _connectInfo.Item.IsConnected = false;
            return;
        }

        if (!_connectInfo.Item.IsConnected)
        {
            bool isTokenErrorChanged = false;
            // The token is taken out and disposed under the lock. The error fields are cleared
            // afterwards, and only when a token was actually dropped.
            lock (_tokenLock)
            {
                if (ApiToken != null)
                {
                    var currentApiToken = ApiToken;
                    ApiToken = null;
                    currentApiToken.Dispose();
                    isTokenErrorChanged = true;
                }
            }
            if (isTokenErrorChanged)
            {
                using (Main.Store.UsingLockContext())
                {
                    _connectInfo.Item.IsTokenError = false;
                    _connectInfo.Item.TokenErrorMessage = null;
                }
            }
        }
    }

    public void Connected()
    {
        lock (_tokenLock)
        {
            // Detaching the old token's handlers first keeps its late events from flagging errors
            // on the state written just below.
            if (_apiToken != null)
            {
                _apiToken.SecretUpdated -= _apiToken_SecretUpdated;
                _apiToken.ExceptionRaised -= _apiToken_ExceptionRaised;
                _apiToken.SecurityExceptionRaised -= _apiToken_SecurityExceptionRaised;
            }
        }

        using (Main.Store.UsingLockContext())
        {
            _connectInfo.Item.IsStoreInitialSynchronization = true;
            _connectInfo.Item.IsConnected = true;
            _connectInfo.Item.IsConnecting = false;
            _connectInfo.Item.ConnectingState = Comm.Info.ConnectInfo.ConnectingStates.None;
            _connectInfo.Item.ConnectingErrorMessage = null;
            _connectInfo.Item.IsTokenError = false;
            _connectInfo.Item.TokenErrorMessage = null;
        }

        lock (_tokenLock)
        {
            var oldApiToken = ApiToken;
            // The new token is installed before the old one is disposed. The setter's own
            // unsubscribe of the old token is then a no-op.
            ApiToken = new(_secretInfo.Item);
            oldApiToken?.Dispose();
        }
    }

    public void Disconnecting()
    {
        var apiApp = new Api.App();
        try
        {
            apiApp.Unlink();
        }
        catch (Exception ex)
        {
            // Unlink failures are only logged, so disconnecting goes on regardless.
            _trace.Warning(ex, "Error pre-disconnecting.");
        }
    }

    public void Dispose()
    {
        _disposableSafe.Dispose();
    }

    public void DisposeManaged()
    {
        lock (_tokenLock)
        {
            if (_apiToken != null)
            {
                // Same hand-off as on disconnect: clearing the property unhooks the events before
                // the old token is disposed.
                var oldApiToken = ApiToken;
                ApiToken = null;
                oldApiToken.Dispose();
            }
        }
    }
    public void DisposeNative()
    {
    }
}
