/*
 * Obtains and caches an access token through the OAuth 2.0 device authorization flow using the
 * OpenIddict client. The static constructor builds a private service container with one client
 * registration, with token storage disabled and in-memory keys. GetDeviceAuthenticationResultAsync
 * returns the cached result while it is far enough from expiry. Otherwise it starts a device
 * challenge, prints the verification URI and user code, and polls until the user approves. The
 * cached result is one static field shared by every caller for the life of the process.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Http.Json;
using System.Threading.Tasks;
using Microsoft.Extensions.DependencyInjection;
using OpenIddict.Client;
using Serilog;
using Settings = TeldeTo.Cloud.TroubleshootCommands.Main.Settings;

namespace TeldeTo.Cloud.TroubleshootCommands.Api.Plumbing;

internal static class OAuth2
{
    private static readonly ILogger _logger = Log.ForContext(typeof(OAuth2));

    private const string _clientId = "YOUR_CLIENT_ID";

    /// <summary>
    /// Held in a static field so the container that owns the client service stays referenced for
    /// the whole process.
    /// </summary>
    private static readonly ServiceProvider _serviceProvider;
    public static OpenIddictClientService ClientService => _clientService;
    private static readonly OpenIddictClientService _clientService;
    /// <summary>
    /// Null until the first successful device login; each re-authentication replaces it entirely.
    /// </summary>
    private static OpenIddictClientModels.DeviceAuthenticationResult? _deviceAuthenticationResult;

    static OAuth2()
    {
        var services = new ServiceCollection();

        services.AddOpenIddict()
            .AddClient(o =>
            {
                o.AllowDeviceAuthorizationFlow();
                // Tokens live only in _deviceAuthenticationResult, so every new process has to
                // authenticate again.
                o.DisableTokenStorage();

                // These keys exist only in memory for this process.
                o.AddEphemeralSigningKey();
                o.AddEphemeralEncryptionKey();

                o.UseSystemNetHttp()
                    .SetProductInformation(typeof(OAuth2).Assembly);

                // The issuer is computed once here, when OAuth2 is first used, so the host
                // override must be set before then.
                o.AddRegistration(new OpenIddictClientRegistration
                {
                    Issuer = new Uri("https://" + Naming.Host + "/"),
                    ClientId = _clientId,
                    Scopes = {
                        Scopes.Account_Read,
                        Scopes.Troubleshoot_Submit,
                    }
                });

            });

        _serviceProvider = services.BuildServiceProvider();
        _clientService = _serviceProvider.GetRequiredService<OpenIddictClientService>();
    }

    public static async System.Threading.Tasks.Task<OpenIddictClientModels.DeviceAuthenticationResult> GetDeviceAuthenticationResultAsync(
        System.Threading.CancellationToken cancellationToken
    )
    {
        if (_deviceAuthenticationResult != null)
        {
            // Because we're not storing the token,
            // we have to do it ourselves for the process.
            // We give a buffer time of 5 minutes to avoid issues with clock skew and network delays.
            if (_deviceAuthenticationResult.AccessTokenExpirationDate is not { } expirationDate ||
                expirationDate > DateTimeOffset.UtcNow + TimeSpan.FromMinutes(5))
            {
                return _deviceAuthenticationResult;
            }
        }

        // The server answers with a device code, a user code, verification URIs, a polling
        // interval and a lifetime for the code.
        var challengeResult = await OAuth2.ClientService.ChallengeUsingDeviceAsync(new()
        {
            CancellationToken = cancellationToken,
        });
        // The complete URI already carries the user code, so the user only confirms it instead of
        // typing it.
        if (challengeResult.VerificationUriComplete != null)
        {
            _logger.Information("");
            _logger.Information("Authentication with your TeldeTo Cloud account is required to continue.");
            _logger.Information("Please visit '{VerificationUriComplete}' and confirm that the displayed code is correct to authenticate.", challengeResult.VerificationUriComplete);
            _logger.Information("Code: {UserCode}", challengeResult.UserCode);
            _logger.Information("");
        }
        else
        {
            _logger.Information("");
            _logger.Information("Authentication with your TeldeTo Cloud account is required to continue.");
            _logger.Information("Please visit '{VerificationUri}' and enter the code to authenticate.", challengeResult.VerificationUri);
            _logger.Information("Code: {UserCode}", challengeResult.UserCode);
            _logger.Information("");
        }

        _logger.Information("Waiting for authentication...");

        // Polls at the server's interval until approval, denial or timeout. The timeout is the
        // shorter of the code lifetime and ten minutes, so a 15-minute lifetime is capped at 10
        // and a 5-minute one stays 5. A failure throws before the assignment, leaving any earlier
        // cached result in place.
        _deviceAuthenticationResult = await OAuth2.ClientService.AuthenticateWithDeviceAsync(new()
        {
            CancellationToken = cancellationToken,
            DeviceCode = challengeResult.DeviceCode,
            Interval = challengeResult.Interval,
            Timeout = challengeResult.ExpiresIn < TimeSpan.FromMinutes(10)
                ? challengeResult.ExpiresIn
                : TimeSpan.FromMinutes(10),
        });

        return _deviceAuthenticationResult;
    }

    /// <summary>
    /// Both scopes are requested together in the client registration above.
    /// </summary>
    public static class Scopes
    {
        public const string Account_Read = "account:read";

        public const string Troubleshoot_Submit = "troubleshoot:submit";
    }
}
