/*
 * Keeps an in-memory, unprotected copy of an access/refresh token pair. A one-shot timer renews
 * the pair about two minutes before expiry. A renewal calls the Security API under _secretLock,
 * replaces the secret and writes a protected copy back to the store's secret object on a pool
 * thread. It then raises SecretUpdated, while failures are reported through
 * SecurityExceptionRaised or ExceptionRaised instead of being thrown. Callers construct the token,
 * attach a SecretUpdated handler and then call Start. TokenHttpApiBase attaches the current access
 * token to each request, and on a SecurityException forces one refresh before retrying.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Base
{
  using BelviRo.Disposable;
  using Serilog;
  using TeldeTo.Cloud.ClientLibrary.Comm.Info;
  using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Security;
  using System;
  using System.Net;
  using System.Net.Http;
  using System.Security;
  using System.Threading.Tasks;

  using TimersTimer = System.Timers.Timer;
  using CommSecretInfo = TeldeTo.Cloud.ClientLibrary.Comm.Info.SecretInfo;

  internal class Token : IDisposableSafe, IDisposable
  {
    /// <summary>
    /// When true, every timer tick forces a refresh, and scheduling uses 1 second at startup and 1
    /// minute afterwards.
    /// </summary>
    private static readonly Boolean SimulateExpiration = false;

    private DisposableSafe _disposableSafe = null;

    private static Serilog.ILogger _trace = Log
      .ForContext<Token>();



    private InstallationIdInfo _installationId = null;

    private ConnectInfo _connectInfo = null;

    private SecretInfo _secret = null;

    /// <summary>
    /// The store object that receives the protected tokens after each refresh.
    /// </summary>
    private CommSecretInfo _commSecret { get; }

    /// <summary>
    /// Returns a copy made under the lock, so callers cannot change the live secret.
    /// </summary>
    public SecretInfo Secret
    {
      get
      {
        lock (_secretLock)
        {
          var secret = new SecretInfo(_secret);
          return secret;
        }
      }
    }

    public String AccessToken
    {
      get
      {
        lock (_secretLock)
        {
          var accessToken = _secret.AccessToken;
          return accessToken;
        }
      }
    }

    /// <summary>
    /// Negative when IssuedAtUtc lies in the future.
    /// </summary>
    public TimeSpan Age
    {
      get
      {
        lock (_secretLock)
        {
          return DateTime.UtcNow - _secret.IssuedAtUtc;
        }
      }
    }

    /// <summary>
    /// Guards _secret, _started and timer scheduling.
    /// </summary>
    private Object _secretLock = new Object();

    public class SecretInfo
    {
      public String AccessToken { get; set; }

      public String RefreshToken { get; set; }

      public DateTime IssuedAtUtc { get; set; }

      public TimeSpan ExpiresIn { get; set; }

      /// <summary>
      /// A lifetime that would pass the largest date, such as a never-expiring one, gives DateTime.MaxValue.
      /// </summary>
      public DateTime ExpiresAtUtc => ExpiresIn >= DateTime.MaxValue - IssuedAtUtc ? DateTime.MaxValue : IssuedAtUtc + ExpiresIn;

      /// <summary>
      /// Throws if the store lock is already held by the current context.
      /// </summary>
      internal SecretInfo(CommSecretInfo commSecret)
      {
        if (Main.Store.IsInLock())
          throw new InvalidOperationException("Cannot create a SecretInfo object while in a Store lock context.");

        // To prevent unnecessary protection and de-protection of the secret, we load the secret from the communication-used Secret object.

        AccessToken = CommSecretInfo.Unprotect(commSecret.AccessTokenProtected);
        RefreshToken = CommSecretInfo.Unprotect(commSecret.RefreshTokenProtected);
        IssuedAtUtc = commSecret.IssuedAtUtc;
        ExpiresIn = commSecret.ExpiresIn;
      }

      /// <summary>
      /// The copy is independent of the source because all four members are strings or value types.
      /// </summary>
      internal SecretInfo(SecretInfo secret)
      {
        AccessToken = secret.AccessToken;
        RefreshToken = secret.RefreshToken;
        IssuedAtUtc = secret.IssuedAtUtc;
        ExpiresIn = secret.ExpiresIn;
      }
    }

    /// <summary>
    /// AutoReset is false, so each tick fires once and must be restarted after rescheduling.
    /// </summary>
    private TimersTimer _refreshTimer;

    private Boolean _started = false;

    public event EventHandler<System.Security.SecurityException> SecurityExceptionRaised;

    /// <summary>
    /// Handlers run synchronously on the calling thread, which is either the timer thread or a
    /// request thread via ForceRefresh.
    /// </summary>
    protected void RaiseSecurityException(object sender, SecurityException securityException)
    {
      if (this.SecurityExceptionRaised != null)
      {
        this.SecurityExceptionRaised(sender, securityException);
      }
    }

    public event EventHandler<Exception> ExceptionRaised;

    protected void RaiseException(Object sender, Exception ex)
    {
      if (this.ExceptionRaised != null)
      {
        this.ExceptionRaised(sender, ex);
      }
    }

    public event EventHandler<SecretInfo> SecretUpdated;

    protected void RaiseSecretUpdated(Object sender, SecretInfo secret)
    {
      if (this.SecretUpdated != null)
      {
        this.SecretUpdated(sender, secret);
      }
    }

    /// <summary>
    /// The store objects are read once and kept. The expiry is published and the refreshing flag
    /// cleared, but the timer does not run until Start.
    /// </summary>
    public Token(CommSecretInfo commSecret)
    {
      this._disposableSafe = new DisposableSafe(this, null);

      _commSecret = commSecret;

      _secret = new SecretInfo(commSecret);

      _refreshTimer = new TimersTimer();
      _refreshTimer.AutoReset = false;
      _refreshTimer.Elapsed += _refreshTimer_Elapsed;

      _connectInfo = Main.Store.GetSingleObject<ConnectInfo>();
      _installationId = Main.Store.GetSingleObject<InstallationIdInfo>();

      _connectInfo.TokenExpiresAtUtc = _secret.ExpiresAtUtc;

      _connectInfo.IsTokenRefreshing = false;

      _trace.Information("Instantiated '{type}'", this.GetType());
    }

    /// <summary>
    /// Calling Start twice does nothing the second time, because _started is checked under the
    /// lock.
    /// </summary>
    public void Start()
    {
      if (this.SecretUpdated == null)
      {
        throw new InvalidOperationException("The SecretUpdated event must have a handler before a TeldeTo Cloud Token can be started.");
      }

      lock (_secretLock)
      {
        if (_started)
          return;

        // ScheduleNextRefresh returns false only for a never-expiring secret, in which case the
        // timer is left stopped.
        var result = this.ScheduleNextRefresh(startup: true);
        if (result)
        {
          _trace.Verbose("Scheduled next token refresh.");
          _refreshTimer.Start();
        }
        else
        {
          _trace.Verbose("Not scheduled next token refresh.");
        }
        _started = true;
      }
    }

    /// <summary>
    /// RefreshToken already catches its own failures and raises the events. These catches therefore
    /// see only what escapes it, such as an exception thrown by an event handler.
    /// </summary>
    private void _refreshTimer_Elapsed(Object sender, System.Timers.ElapsedEventArgs e)
    {
      try
      {
        _trace.Information("Time to refresh token.");

        this.RefreshToken(SimulateExpiration);
      }
      catch (SecurityException secEx)
      {
        _trace.Verbose(secEx, "SecurityException refreshing token.");

        this.RaiseSecurityException(this, secEx);
      }
      catch (Exception ex)
      {
        _trace.Verbose(ex, "Exception refreshing token.");

        this.RaiseException(this, ex);
      }
      finally
      {
        // Rescheduling in finally keeps the timer cycle alive after a failed refresh.
        var result = this.ScheduleNextRefresh(startup: false);
        if (result)
        {
          _trace.Verbose("Scheduled next token refresh.");
          _refreshTimer.Start();
        }
        else
        {
          _trace.Verbose("Not scheduled next token refresh.");
        }
      }
    }

    /// <summary>
    /// Sets the timer interval from the secret's age. Example: issued at 10:00 with a 60-minute
    /// lifetime and now 10:30 gives 30 minutes until expiry, so the refresh runs in 28 minutes.
    /// Under 2 minutes left gives 1 second, and an already past expiry gives 15 seconds. A zero
    /// lifetime gives 1 second at startup and 1 minute otherwise, and a TimeSpan.MaxValue lifetime
    /// returns false.
    /// </summary>
    private Boolean ScheduleNextRefresh(Boolean startup = false)
    {
      lock (_secretLock)
      {
        if (SimulateExpiration)
        {
          // Used for testing.

          if (startup)
          {
            _refreshTimer.Interval = TimeSpan.FromSeconds(1).TotalMilliseconds;

            _trace.Information("Simulating secret expiration. Scheduling refresh now.");
          }
          else
          {
            _refreshTimer.Interval = TimeSpan.FromMinutes(1).TotalMilliseconds;

            _trace.Information("Simulating secret expiration. Scheduling refresh in 1 minute.");
          }

          return true;
        }

        DateTime nowUtc = DateTime.UtcNow;
        // RefreshToken stores MaxValue for a non-positive server lifetime, so after such a refresh
        // scheduling stops here.
        if (_secret.ExpiresIn == TimeSpan.MaxValue)
        {
          // The token never expires. Skip.

          _trace.Information("Secret never expires. Not scheduling refresh.");

          return false;
        }
        else if (_secret.ExpiresIn == TimeSpan.Zero)
        {
          // The token seems to have expired already, try to refresh now.

          if (startup)
          {
            _refreshTimer.Interval = TimeSpan.FromSeconds(1).TotalMilliseconds;

            _trace.Information("Secret expires in 0. Scheduling refresh now.");
          }
          else
          {
            _refreshTimer.Interval = TimeSpan.FromMinutes(1).TotalMilliseconds;

            _trace.Information("Secret expires in 0. Scheduling refresh in 1 minute.");
          }

          return true;
        }


        DateTime secretIssuedAt = _secret.IssuedAtUtc;
        var elapsed = nowUtc - secretIssuedAt;

        // An issue time ahead of this machine's clock is retried every second until the clock
        // catches up.
        if (elapsed < TimeSpan.Zero)
        {
          _refreshTimer.Interval = TimeSpan.FromSeconds(1).TotalMilliseconds;

          _trace.Information("Token was issued in the future (not sane). Scheduling refresh in 1 second. (UtcNow={now}, Secret.IssuedAt={issuedAt}, Elapsed={elapsed})",
            nowUtc, secretIssuedAt, elapsed);

          return true;
        }

        // Equals ExpiresIn minus elapsed.
        TimeSpan untilExpiration = -(elapsed - _secret.ExpiresIn);
        if (untilExpiration < TimeSpan.Zero)
        {
          // At this point, the token should have been refreshed, and yet, it's in the past. Try again in 15 seconds.

          _refreshTimer.Interval = TimeSpan.FromSeconds(15).TotalMilliseconds;

          _trace.Information("Token has expired. Scheduling refresh in 15 seconds. (UtcNow={now}, Secret.IssuedAt={issuedAt}, Elapsed={elapsed}, UntilExpiration={untilExpiration})",
            nowUtc, secretIssuedAt, elapsed, untilExpiration);

          return true;
        }

        // We are going to wait until 2 minutes before it expires.
        TimeSpan minutesTwo = TimeSpan.FromMinutes(2);

        // We already subtracted the elapsed time above.
        if (untilExpiration < minutesTwo)
        {
          // Expired in less than 2 minutes. We'll try to schedule current secret refresh in 1 second.

          _refreshTimer.Interval = TimeSpan.FromSeconds(1).TotalMilliseconds;

          _trace.Information("Token expired in less than 2 minutes. Scheduling refresh in 1 second. (UtcNow={now}, Secret.IssuedAt={issuedAt}, Elapsed={elapsed}, UntilExpiration={untilExpiration})",
            nowUtc, secretIssuedAt, elapsed, untilExpiration);

          return true;
        }

        // Refresh 2 minutes before the secret expires.

        var refreshIn = untilExpiration - minutesTwo;

        // Interval is in milliseconds, so 28 minutes becomes 1,680,000.
        _refreshTimer.Interval = refreshIn.TotalMilliseconds;

        _trace.Information("Scheduling refresh 2 minutes before the token expires. (UtcNow={now}, Secret.IssuedAt={issuedAt}, Elapsed={elapsed}, UntilExpiration={untilExpiration}, RefreshIn={refreshIn})",
          nowUtc, secretIssuedAt, elapsed, untilExpiration, TimeSpan.FromMilliseconds(_refreshTimer.Interval));

        return true;
      }
    }

    /// <summary>
    /// Caller must hold _secretLock. A null token or a non-positive lifetime counts as expired
    /// before any time check.
    /// </summary>
    private Boolean IsTokenExpired()
    {
      // Don't lock, we are already inside a lock.

      DateTime secretIssuedAt = _secret.IssuedAtUtc;

      // No access token.

      if (_secret.AccessToken == null)
      {
        _trace.Information("No token. Token expired.");

        return true;
      }


      // The access token is expired (token expires in zero seconds - cannot be used).

      if (_secret.ExpiresIn <= TimeSpan.Zero)
      {
        _trace.Information("Token expired in the past. Token expired.");

        return true;
      }


      // Both of the above checks can be used to identify a token that has been revoked and it will require a refresh.
      // Next, do a time-based expiration check.

      if (DateTime.UtcNow - secretIssuedAt > _secret.ExpiresIn)
      {
        _trace.Information("Based on Secret.ExpiresIn, Token expired. (UtcNow={now}, Secret.IssuedAt={issuedAt}, Secret.ExpiresIn={expiresIn})",
          DateTime.UtcNow, secretIssuedAt, _secret.ExpiresIn);

        return true;
      }

      _trace.Information("Based on Secret.ExpiresIn, Token NOT expired. (UtcNow={now}, Secret.IssuedAt={issuedAt}, Secret.ExpiresIn={expiresIn})",
        DateTime.UtcNow, secretIssuedAt, _secret.ExpiresIn);

      return false;
    }

    private Boolean IsTokenExpiringSoon()
    {
      // Don't lock, we are already inside a lock.

      // First, double-check if it's already expired.

      if (this.IsTokenExpired())
      {
        return true;
      }

      DateTime secretIssuedAt = _secret.IssuedAtUtc;
      // The extra 10 seconds makes a tick scheduled exactly 2 minutes before expiry pass this
      // test. Example: with a 60-minute lifetime this becomes true after 57 minutes 50 seconds,
      // while the tick fires at 58 minutes.
      if (DateTime.UtcNow - secretIssuedAt > _secret.ExpiresIn - (TimeSpan.FromMinutes(2) + TimeSpan.FromSeconds(10)))
      {
        _trace.Information("Based on Secret.ExpiresIn, Token is expiring within 2 minutes. (UtcNow={now}, Secret.IssuedAt={issuedAt}, Secret.ExpiresIn={expiresIn})",
          DateTime.UtcNow, secretIssuedAt, _secret.ExpiresIn);

        return true;
      }

      return false;
    }

    /// <summary>
    /// The expiry check is done before and again after setting IsTokenRefreshing, so a refresh
    /// finished by another thread in between is not repeated. The API call runs while holding
    /// _secretLock, which blocks Secret, AccessToken and Age readers until it returns. The finally
    /// also runs on the early returns, clearing the flag and republishing expiry.
    /// </summary>
    private void RefreshToken(Boolean force)
    {
      SecretInfo secretUpdated = null;

      try
      {
        lock (_secretLock)
        {
          if (!force && !IsTokenExpiringSoon())
          {
            _trace.Verbose("Token not expiring soon, and not forcing refresh. Skipping.");
            return;
          }
        }

        _connectInfo.IsTokenRefreshing = true;

        lock (_secretLock)
        {
          if (!force && !IsTokenExpiringSoon())
          {
            _trace.Verbose("Token not expiring soon, and not forcing refresh. Skipping.");
            return;
          }

          _trace.Information("Refreshing token...");

          GetAccessTokenReturnInfo tokenResponse = null;
          try
          {
            _trace.Verbose("Secret: {secretJson}", Newtonsoft.Json.JsonConvert.SerializeObject(new { _secret.IssuedAtUtc, _secret.ExpiresIn }));

            Security securityApi = new();
            var request = new GetAccessTokenInfo()
            {
              InstallationId = _installationId.InstallationId,
              RefreshToken = _secret.RefreshToken
            };

            tokenResponse = securityApi.GetAccessToken(request);
          }
          catch (HttpRequestException htex)
          {
            _trace.Warning(htex, "Error refreshing token.");

            // Unauthorized or Forbidden becomes a SecurityException, reported below through
            // SecurityExceptionRaised. Other HTTP errors are rethrown and reported through
            // ExceptionRaised.
            if (htex.StatusCode == System.Net.HttpStatusCode.Forbidden || htex.StatusCode == System.Net.HttpStatusCode.Unauthorized)
            {
              throw new SecurityException();
            }

            throw;
          }

          _trace.Verbose("TokenResponse: {responseJson}", Newtonsoft.Json.JsonConvert.SerializeObject(new { HasAccessToken = !String.IsNullOrEmpty(tokenResponse?.AccessToken), ExpiresAfter = tokenResponse?.ExpiresAfter }));

          if (tokenResponse == null ||
            String.IsNullOrEmpty(tokenResponse.AccessToken))
          {
            _trace.Warning("Invalid TokenResponse.");
            throw new Exception("Invalid token response.");
          }

          _secret.AccessToken = tokenResponse.AccessToken;
          // The previous refresh token is kept when the response carries no new one.
          if (!String.IsNullOrEmpty(tokenResponse.NewRefreshToken))
            _secret.RefreshToken = tokenResponse.NewRefreshToken;
          // A zero or negative ExpiresAfter is treated as never expiring.
          _secret.ExpiresIn = tokenResponse.ExpiresAfter > TimeSpan.Zero ? tokenResponse.ExpiresAfter : TimeSpan.MaxValue;
          // The issue time is this machine's clock at receipt, which the scheduling arithmetic
          // measures against.
          _secret.IssuedAtUtc = DateTime.UtcNow;

          // A snapshot for use after the lock is released, on the persistence task and in the
          // event.
          secretUpdated = new SecretInfo(_secret);

          _trace.Verbose("Updated Secret: {secretJson}", Newtonsoft.Json.JsonConvert.SerializeObject(new { _secret.IssuedAtUtc, _secret.ExpiresIn }));
          _trace.Verbose("Secret finished updating.");
        }

        // Persisting the token is fire-and-forget, and its failures are only logged. SecretUpdated
        // may therefore fire before the store copy is written.
        Task.Run(() =>
        {
          try
          {
            var accessTokenProtected = CommSecretInfo.Protect(secretUpdated.AccessToken);
            var refreshTokenProtected = CommSecretInfo.Protect(secretUpdated.RefreshToken);

            // We need to lock the store because the secret updated is being handled in another thread (while we're in this lock).
            using (Main.Store.UsingLockContext())
            {
              _commSecret.AccessTokenProtected = accessTokenProtected;
              // The stored refresh token is replaced only when Protect returned a value.
              if (refreshTokenProtected != null)
              {
                _commSecret.RefreshTokenProtected = refreshTokenProtected;
              }
              _commSecret.IssuedAtUtc = secretUpdated.IssuedAtUtc;
              _commSecret.ExpiresIn = secretUpdated.ExpiresIn;
              _commSecret.OnChange();
            }
          }
          catch (Exception ex)
          {
            _trace.Warning(ex, "Error persisting secret.");
          }
        });

        RaiseSecretUpdated(this, secretUpdated);
      }
      catch (SecurityException secEx)
      {
        RaiseSecurityException(this, secEx);
      }
      catch (Exception ex)
      {
        RaiseException(this, ex);
      }
      finally
      {
        _connectInfo.IsTokenRefreshing = false;
        // The Secret getter takes the lock and copies, so this reads the post-refresh expiry.
        _connectInfo.TokenExpiresAtUtc = Secret.ExpiresAtUtc;
      }
    }

    /// <summary>
    /// JObject.Add throws ArgumentException if a key repeats.
    /// </summary>
    private Newtonsoft.Json.Linq.JObject ToJsonObject(System.Collections.Generic.IEnumerable<System.Collections.Generic.KeyValuePair<String, String>> keyValues)
    {
      var jo = new Newtonsoft.Json.Linq.JObject();
      foreach (var kvp in keyValues)
      {
        var jv = new Newtonsoft.Json.Linq.JValue(kvp.Value);
        jo.Add(kvp.Key, jv);
      }
      return jo;
    }

    /// <summary>
    /// Refresh failures are reported through the events, not thrown. The timer is then stopped,
    /// rescheduled and restarted so the next tick is measured from the new secret.
    /// </summary>
    public void ForceRefresh()
    {
      _trace.Information("Forcing token refresh.");

      this.RefreshToken(force: true);

      // Just incase this was called outside of a token refresh timer elapsed handler, restart the timer.

      _trace.Verbose("Restarting token refresh timer.");

      _refreshTimer.Stop();

      this.ScheduleNextRefresh(startup: false);

      _refreshTimer.Start();
    }

    /// <summary>
    /// Forces a refresh of the token if it is older than the specified time interval.
    /// </summary>
    public Boolean ForceRefreshIfOld(TimeSpan ifThisOld)
    {
      _trace.Information("Forcing token refresh, if it's old. (IfThisOld={ifThisOld})", ifThisOld);

      var doRefresh = false;
      // The age decision is made under the lock, and ForceRefresh runs after it is released.
      // Example: with ifThisOld at 10 minutes and an age of 12 minutes, the token is refreshed and
      // true is returned.
      lock (_secretLock)
      {
        if (this.Age > ifThisOld)
        {
          _trace.Verbose("Token is older. Forcing refresh. (IfThisOld={ifThisOld}, Age={age})", ifThisOld, this.Age);

          doRefresh = true;
        }
        else
        {
          _trace.Verbose("Token is not older. (IfThisOld={ifThisOld}, Age={age})", ifThisOld, this.Age);
        }
      }
      if (doRefresh)
      {
        this.ForceRefresh();
        return true;
      }

      return false;
    }

    #region IDisposable Members

    /// <summary>
    /// Detaching the handler before disposing prevents a pending tick from calling into this
    /// instance. Setting the field to null makes a second call skip this block.
    /// </summary>
    public void DisposeManaged()
    {
      _trace.Information("Disposing managed.");

      if (_refreshTimer != null)
      {
        _refreshTimer.Elapsed -= _refreshTimer_Elapsed;
        _refreshTimer.Dispose();
        _refreshTimer = null;
      }
    }

    public void DisposeNative()
    {
      // Do nothing.
    }

    public void Dispose()
    {
      // Disposal goes through the DisposableSafe helper created in the constructor.
      _disposableSafe.Dispose();
    }

    #endregion
  }

  /// <summary>
  /// Adds bearer authorization to the base HTTP request helpers. On a SecurityException it forces
  /// at most one token refresh per stale token and retries once.
  /// </summary>
  internal abstract class TokenHttpApiBase : HttpApiBase
  {
    private Object _tokenRefreshLock = new Object();

    protected TokenHttpApiBase() : base(null)
    {
    }

    /// <summary>
    /// Read on every request, so a replaced token object is picked up. Null leads to
    /// SecurityException.
    /// </summary>
    protected Token Token
    {
      get
      {
        return Main.TokenService.ApiToken;
      }
    }

    protected override TResponse RequestBlock<TResponse>(HttpMethod method, String fullUrl, Func<HttpRequestMessage, TResponse> func, NotFoundBehavior notFoundBehavior = NotFoundBehavior.ThrowException)
    {
      var token = this.Token ?? throw new SecurityException();

      // Captured so that, after a failure, it can be compared with the token's current value.
      var accessToken = token.AccessToken;
      // A subclass may put the token into the URL. In that case the Authorization header is not
      // added.
      var overriddenUrl = this.OverrideUrlAccessTokenInsertion(ref fullUrl, token.AccessToken);

      // The token is read when the request is built, so the retry carries a token refreshed in the
      // meantime.
      Func<HttpRequestMessage, TResponse> authorizedFunc = (request) =>
      {
        // HTTP GET cannot override request. Hence it should overrides the Url.

        if (!this.OverrideRequestAccessTokenInsertion(request, token.AccessToken))
        {
          if (!overriddenUrl)
            request.Headers.Add("Authorization", "Bearer " + token.AccessToken);
        }

        return func(request);
      };

      try
      {
        return base.RequestBlock<TResponse>(method, fullUrl, authorizedFunc, notFoundBehavior);
      }
      catch (SecurityException)
      {
        // The per-instance lock means concurrent failing requests trigger one refresh. Later ones
        // see a changed token and skip it.
        lock (_tokenRefreshLock)
        {
          // If the AccessToken field has not changed since the token refresh process,
          // it means that this is an old request and we should request a token refresh.

          if (accessToken == token.AccessToken)
          {
            token.ForceRefresh();
          }
        }

        // The retry always throws on not-found, whatever the caller asked for. A second
        // SecurityException propagates to the caller.
        return base.RequestBlock<TResponse>(method, fullUrl, authorizedFunc, notFoundBehavior: NotFoundBehavior.ThrowException);
      }
    }

    protected override async Task<TResponse> RequestBlockAsync<TResponse>(HttpMethod method, String fullUrl, Func<HttpRequestMessage, Task<TResponse>> func, NotFoundBehavior notFoundBehavior = NotFoundBehavior.ThrowException)
    {
      var token = this.Token ?? throw new SecurityException();

      var accessToken = token.AccessToken;
      var overriddenUrl = this.OverrideUrlAccessTokenInsertion(ref fullUrl, token.AccessToken);

      Func<HttpRequestMessage, Task<TResponse>> authorizedFunc = async (request) =>
      {
        // HTTP GET cannot override request. Hence it should overrides the Url.

        if (!this.OverrideRequestAccessTokenInsertion(request, token.AccessToken))
        {
          if (!overriddenUrl)
            request.Headers.Add("Authorization", "Bearer " + token.AccessToken);
        }

        return await func(request);
      };

      // The task is awaited inside the try, so this catch also sees faults from the returned
      // task.
      try
      {
        return await base.RequestBlockAsync<TResponse>(method, fullUrl, authorizedFunc, notFoundBehavior);
      }
      catch (SecurityException)
      {
        // ForceRefresh is synchronous, so it can run inside this lock without an await.
        lock (_tokenRefreshLock)
        {
          // If the AccessToken field has not changed since the token refresh process,
          // it means that this is an old request and we should request a token refresh.

          if (accessToken == token.AccessToken)
          {
            token.ForceRefresh();
          }
        }

        // The retry always throws on not-found, whatever the caller asked for. A second
        // SecurityException propagates to the caller.
        return await base.RequestBlockAsync<TResponse>(method, fullUrl, authorizedFunc, notFoundBehavior: NotFoundBehavior.ThrowException);
      }
    }

    /// <summary>
    /// Subclasses that place the token in the URL return true after rewriting fullUrl.
    /// </summary>
    protected virtual Boolean OverrideUrlAccessTokenInsertion(ref String fullUrl, String accessToken)
    {
      return false;
    }

    /// <summary>
    /// Subclasses that set the token on the request themselves return true to suppress both the URL
    /// and header paths.
    /// </summary>
    protected virtual Boolean OverrideRequestAccessTokenInsertion(HttpRequestMessage request, String accessToken)
    {
      return false;
    }
  }
}
