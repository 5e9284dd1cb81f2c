// Stands in for the cloud service and its sign-in service (the hosts Naming.Host / Naming.ApiHost
// name when TELDETO_CLOUD_HOST=local): the OAuth 2.0 device flow (discovery, device authorization,
// token; every device code is approved at once, there being no one to sign in), the account and
// troubleshoot API the program calls, and the form upload target that keeps the uploaded files.
// It also stands in for the cloud API that the client library (005) calls on the host its
// Service/Api/Naming.cs gives for local (local.service-host.example, port 443): see ClientApi.cs.
//
// Arguments: --user <name> [--user-id <id>] --storage <folder> --certs <folder holding cert.pem and key.pem>
//            [--host local.service.example] [--address 127.0.0.1] [--sign-in-port 443] [--api-port 4443]
//            and the client API's options listed in ClientApi.cs
using System.Collections.Concurrent;
using System.Buffers.Text;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.Http.Features;

var builder = WebApplication.CreateBuilder(args);
var config = builder.Configuration;
string Required(string key) => config[key] ?? throw new ArgumentException($"--{key} is required");

var userName = Required("user");
var userId = config["user-id"] ?? new Guid(MD5.HashData(Encoding.UTF8.GetBytes(userName))).ToString();
var storage = Path.GetFullPath(Required("storage"));
var certs = Required("certs");
var host = config["host"] ?? "local.service.example";
var signInPort = int.Parse(config["sign-in-port"] ?? "443");
var apiPort = int.Parse(config["api-port"] ?? "4443");
var address = IPAddress.Parse(config["address"] ?? "127.0.0.1");

var issuer = $"https://{host}{(signInPort == 443 ? "" : ":" + signInPort)}/";
var apiBase = $"https://{host}{(apiPort == 443 ? "" : ":" + apiPort)}";
var certificate = X509Certificate2.CreateFromPemFile(Path.Combine(certs, "cert.pem"), Path.Combine(certs, "key.pem"));
Directory.CreateDirectory(storage);

builder.WebHost.ConfigureKestrel(kestrel =>
{
    kestrel.Limits.MaxRequestBodySize = null; // service dumps can be large
    foreach (var port in new[] { signInPort, apiPort }.Distinct())
        kestrel.Listen(address, port, listen => listen.UseHttps(certificate));
});
builder.Logging.AddFilter("Microsoft.AspNetCore", LogLevel.Warning);
builder.Services.Configure<FormOptions>(o => o.MultipartBodyLengthLimit = long.MaxValue);
// Names go out as written: snake_case for OAuth, the program's own property names for the API.
builder.Services.ConfigureHttpJsonOptions(o => o.SerializerOptions.PropertyNamingPolicy = null);

var app = builder.Build();
var log = app.Logger;

const string DeviceCodeGrant = "urn:ietf:params:oauth:grant-type:device_code";
var deviceCodes = new ConcurrentDictionary<string, string>();             // device code -> scope
var accessTokens = new ConcurrentDictionary<string, DateTimeOffset>();    // token -> expiry (sign-in and client API)
var uploadTokens = new ConcurrentDictionary<string, string>();            // submission id -> upload token
var signingKey = RSA.Create(2048);
var idPattern = new Regex("^[A-Za-z0-9-]{1,64}$");

string NewSecret() => Convert.ToHexString(RandomNumberGenerator.GetBytes(24)).ToLowerInvariant();
IResult OAuthError(string error, string description) =>
    Results.Json(new { error, error_description = description }, statusCode: 400);

bool IsAuthorized(HttpContext context)
{
    var header = context.Request.Headers.Authorization.ToString();
    return header.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase)
        && accessTokens.TryGetValue(header[7..].Trim(), out var expiry)
        && expiry > DateTimeOffset.UtcNow;
}

// ---- Sign-in service ----

app.MapGet("/.well-known/openid-configuration", () => Results.Json(new
{
    issuer,
    device_authorization_endpoint = issuer + "connect/device",
    token_endpoint = issuer + "connect/token",
    jwks_uri = issuer + ".well-known/jwks",
    grant_types_supported = new[] { DeviceCodeGrant },
    scopes_supported = new[] { "account:read", "troubleshoot:submit" },
    token_endpoint_auth_methods_supported = new[] { "none" },
}));

// The client requires a key set, though it verifies nothing with it here (no id_token is issued).
app.MapGet("/.well-known/jwks", () =>
{
    var key = signingKey.ExportParameters(false);
    return Results.Json(new { keys = new[] { new
    {
        kty = "RSA", use = "sig", alg = "RS256", kid = "stand-in",
        n = Base64Url.EncodeToString(key.Modulus), e = Base64Url.EncodeToString(key.Exponent),
    } } });
});

app.MapPost("/connect/device", (HttpRequest request) =>
{
    var form = request.Form;
    if (string.IsNullOrEmpty(form["client_id"]))
        return OAuthError("invalid_client", "The client_id parameter is missing.");
    var deviceCode = NewSecret();
    var userCode = RandomNumberGenerator.GetString("BCDFGHJKLMNPQRSTVWXZ", 8).Insert(4, "-");
    deviceCodes[deviceCode] = form["scope"].ToString();
    log.LogInformation("Device authorization for {ClientId}, user code {UserCode} (approved at once)", form["client_id"].ToString(), userCode);
    return Results.Json(new
    {
        device_code = deviceCode,
        user_code = userCode,
        verification_uri = issuer + "device",
        expires_in = 600,
        interval = 1,
    });
});

app.MapPost("/connect/token", (HttpRequest request) =>
{
    var form = request.Form;
    if (form["grant_type"] != DeviceCodeGrant)
        return OAuthError("unsupported_grant_type", "Only the device code grant is served.");
    if (!deviceCodes.TryRemove(form["device_code"].ToString(), out var scope))
        return OAuthError("invalid_grant", "The device code is unknown or was already used.");
    var accessToken = NewSecret();
    accessTokens[accessToken] = DateTimeOffset.UtcNow.AddHours(1);
    log.LogInformation("Issued an access token for {UserName}", userName);
    return Results.Json(new { access_token = accessToken, token_type = "Bearer", expires_in = 3600, scope });
});

// ---- Cloud API ----

app.MapGet("/OAuth2/v1/Account/UserInfo", (HttpContext context) =>
    IsAuthorized(context) ? Results.Json(new { Id = userId, UserName = userName }) : Results.Unauthorized());

app.MapPost("/OAuth2/v1/Troubleshoot/SubmissionUrl", (HttpContext context, SubmissionUrlRequest body) =>
{
    if (!IsAuthorized(context))
        return Results.Unauthorized();
    if (string.IsNullOrEmpty(body.Name) || string.IsNullOrEmpty(body.DeviceName))
        return Results.BadRequest("Name and DeviceName are required.");
    return Submission(body.Id, body.Name, body.DeviceName);
});

// The client library's Troubleshoot/GetSubmissionUrl (ClientApi.cs) hands out the same submissions.
IResult Submission(string? requestedId, string name, string? deviceName)
{
    var id = string.IsNullOrEmpty(requestedId) ? Guid.NewGuid().ToString() : requestedId;
    if (!idPattern.IsMatch(id))
        return Results.BadRequest("Malformed submission Id.");
    var uploadToken = uploadTokens.GetOrAdd(id, _ => NewSecret());
    log.LogInformation("Submission {Id} for {Name} on {DeviceName}", id, name, deviceName);
    return Results.Json(new
    {
        Id = id,
        Url = $"{apiBase}/Upload/{id}",
        Fields = new Dictionary<string, string> { ["SubmissionId"] = id, ["UploadToken"] = uploadToken },
    });
}

// ---- Upload target ----

app.MapPost("/Upload/{id}", async (string id, HttpRequest request) =>
{
    if (!request.HasFormContentType)
        return Results.BadRequest("A form upload is expected.");
    var form = await request.ReadFormAsync();
    if (!uploadTokens.TryGetValue(id, out var uploadToken)
        || form["SubmissionId"] != id || form["UploadToken"] != uploadToken)
        return Results.StatusCode(StatusCodes.Status403Forbidden);
    if (form.Files.Count == 0)
        return Results.BadRequest("The form holds no file.");
    var folder = Directory.CreateDirectory(Path.Combine(storage, id)).FullName;
    foreach (var file in form.Files)
    {
        var name = Path.GetFileName(file.FileName);
        if (string.IsNullOrEmpty(name) || name is "." or "..")
            name = file.Name + ".bin";
        await using var target = File.Create(Path.Combine(folder, name));
        await file.CopyToAsync(target);
        log.LogInformation("Stored {File} ({Length} bytes) for submission {Id}", Path.Combine(folder, name), file.Length, id);
    }
    return Results.NoContent();
}).DisableAntiforgery();

ClientApi.Map(app, config, userName, userId, accessTokens, IsAuthorized, Submission);

log.LogInformation("Cloud service stand-in for {UserName} ({UserId}): issuer {Issuer}, API {Api}, storage {Storage}", userName, userId, issuer, apiBase, storage);
app.Run();

record SubmissionUrlRequest(string? Id, string? Name, string? DeviceName);
