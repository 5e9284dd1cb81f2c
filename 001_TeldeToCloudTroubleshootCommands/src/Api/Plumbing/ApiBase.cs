/*
 * Sends authenticated JSON requests to the API host on behalf of the derived endpoint classes.
 * Each call builds an absolute URL from Naming.ApiHost and obtains a device-flow access token from
 * OAuth2, which may prompt the user and wait. It puts that token in the bearer header of one
 * static HttpClient shared by every instance, then sends the request. A non-success status is
 * logged and thrown; otherwise the JSON body is deserialized into the response type. The two
 * InvokeApiAsync overloads differ only in whether a JSON request body is attached.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Http.Json;
using System.Text.Json;
using Serilog;
using Serilog.Context;

namespace TeldeTo.Cloud.TroubleshootCommands.Api.Plumbing;

internal abstract class ApiBase
{
    private static readonly ILogger _logger = Log.ForContext<ApiBase>();

    // Reuse HttpClient instance for efficiency.
    private static readonly HttpClient _httpClient = new HttpClient();

    protected ApiBase()
    {
    }

    // Generic API call without a request body, for methods like GET or DELETE.
    protected async System.Threading.Tasks.Task<TResponse?> InvokeApiAsync<TResponse>(
        string method, 
        string relativeUrl, 
        System.Threading.CancellationToken cancellationToken
    )
    {
        var fullUrl = "https://" + Naming.ApiHost + relativeUrl;

        // The first call, or any call once the cached token is within five minutes of expiry, runs
        // the interactive device login described in OAuth2.
        var authenticationResult = await OAuth2.GetDeviceAuthenticationResultAsync(cancellationToken);
        var accessToken = authenticationResult.AccessToken;
        // The header goes on the shared client's defaults, so it applies to every later request
        // that client sends, not only this one.
        _httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);

        _logger.Verbose(
            "Invoking API: {Method} {Url}",
            method,
            fullUrl
        );

        var response = await _httpClient.SendAsync(
            new HttpRequestMessage(new HttpMethod(method), fullUrl),
            cancellationToken
        );

        if (!response.IsSuccessStatusCode)
        {
            // The body is read as text before throwing, so the server's error message reaches the
            // log.
            var contentText = await response.Content.ReadAsStringAsync(cancellationToken);
            _logger.Warning(
                "API call failed: {Method} {Url} - Status Code: {StatusCode}, Response: {Response}",
                method,
                fullUrl,
                response.StatusCode,
                contentText
            );
            // The status is already known to be non-success here, so this always raises
            // HttpRequestException.
            response.EnsureSuccessStatusCode(); // Throws
        }

        // A JSON null body yields null for reference response types.
        var result = await response.Content.ReadFromJsonAsync<TResponse>(cancellationToken);

        return result;
    }

    // Generic API call with a request body, for methods like POST or PUT.
    protected async System.Threading.Tasks.Task<TResponse?> InvokeApiAsync<TRequest, TResponse>(
        string method, 
        string relativeUrl, 
        TRequest? requestBody, 
        System.Threading.CancellationToken cancellationToken
    )
    {
        var fullUrl = "https://" + Naming.ApiHost + relativeUrl;

        var authenticationResult = await OAuth2.GetDeviceAuthenticationResultAsync(cancellationToken);
        var accessToken = authenticationResult.AccessToken;
        _httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);

        _logger.Verbose(
            "Invoking API: {Method} {Url}",
            method,
            fullUrl
        );

        // JsonContent.Create serializes with System.Text.Json web defaults and an application/json
        // content type; a null body is sent as the JSON literal null.
        var request = new HttpRequestMessage(new HttpMethod(method), fullUrl)
        {
            Content = JsonContent.Create(requestBody)
        };

        var response = await _httpClient.SendAsync(request, cancellationToken);

        if (!response.IsSuccessStatusCode)
        {
            var contentText = await response.Content.ReadAsStringAsync(cancellationToken);
            _logger.Warning(
                "API call failed: {Method} {Url} - Status Code: {StatusCode}, Response: {Response}",
                method,
                fullUrl,
                response.StatusCode,
                contentText
            );
            response.EnsureSuccessStatusCode(); // Throws
        }

        // Same failure and deserialization rules as the body-less overload above.
        var result = await response.Content.ReadFromJsonAsync<TResponse>(cancellationToken);

        return result;
    }
}
