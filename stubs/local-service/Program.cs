// Stands in for the TeldeTo Cloud local service, as far as the troubleshoot program meets it:
// the gRPC endpoint GetConnected, over TLS on the service's Unix socket, answering from the account
// given on the command line; the certificate it publishes in the service's state folder (which the
// program pins); and a state file in that folder. Handed a listening socket by a service manager that owns the socket
// (systemd's LISTEN_FDS and LISTEN_PID, as for a socket unit with Accept=no), it serves that one instead of its own.
//
// Usage: LocalService --user-name NAME --user-id ID --device-name NAME [--connected true|false]
//        [--socket /run/teldeto-cloud/service.socket] [--state /var/lib/TeldeTo.Cloud.Service]
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using Grpc.Core;
using Microsoft.AspNetCore.Server.Kestrel.Core;
using TeldeTo.Cloud.Comm.Rpc;

var builder = WebApplication.CreateBuilder(args);
var config = builder.Configuration;
var socketPath = config["socket"] ?? "/run/teldeto-cloud/service.socket";
var statePath = config["state"] ?? "/var/lib/TeldeTo.Cloud.Service";
var account = new GetConnectedReply
{
    IsConnected = bool.Parse(config["connected"] ?? "true"),
    UserName = config["user-name"] ?? "",
    UserId = config["user-id"] ?? "",
    DeviceName = config["device-name"] ?? Environment.MachineName,
};

// A fresh self-signed certificate per start, published for the program to pin.
using var key = RSA.Create(2048);
var request = new CertificateRequest("CN=localhost", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
request.CertificateExtensions.Add(new X509EnhancedKeyUsageExtension([new Oid("1.3.6.1.5.5.7.3.1")], false));
var san = new SubjectAlternativeNameBuilder();
san.AddDnsName("localhost");
request.CertificateExtensions.Add(san.Build());
using var certificate = request.CreateSelfSigned(DateTimeOffset.UtcNow.AddMinutes(-5), DateTimeOffset.UtcNow.AddYears(1));

Directory.CreateDirectory(statePath);
File.WriteAllText(Path.Join(statePath, "LocalRpc.cer"), certificate.ExportCertificatePem());
File.WriteAllText(Path.Join(statePath, "State.json"),
    $"{{ \"Started\": \"{DateTimeOffset.UtcNow:O}\", \"ProcessId\": {Environment.ProcessId}, \"Connected\": {account.IsConnected.ToString().ToLowerInvariant()} }}");

var handedSocket = Environment.GetEnvironmentVariable("LISTEN_FDS") != null;
Directory.CreateDirectory(Path.GetDirectoryName(socketPath)!, UnixFileMode.UserRead | UnixFileMode.UserWrite | UnixFileMode.UserExecute);
if (!handedSocket)
    File.Delete(socketPath);

builder.WebHost.ConfigureKestrel(kestrel =>
{
    Action<ListenOptions> configure = listen =>
    {
        listen.Protocols = HttpProtocols.Http2;
        listen.UseHttps(certificate);
    };
    if (handedSocket)
        kestrel.UseSystemd(configure);
    else
        kestrel.ListenUnixSocket(socketPath, configure);
});
builder.Services.AddGrpc();
builder.Services.AddSingleton(account);

var app = builder.Build();
app.MapGrpcService<LocalRpcService>();
app.Lifetime.ApplicationStarted.Register(() =>
{
    if (!handedSocket)
        File.SetUnixFileMode(socketPath, UnixFileMode.UserRead | UnixFileMode.UserWrite);
    app.Logger.LogInformation("Local service stand-in (process {ProcessId}) on {Socket} for {UserName} on {DeviceName}, connected {Connected}",
        Environment.ProcessId, socketPath, account.UserName, account.DeviceName, account.IsConnected);
});
app.Lifetime.ApplicationStopped.Register(() =>
{
    if (!handedSocket)
        File.Delete(socketPath);
});
app.Run();

class LocalRpcService(GetConnectedReply account) : LocalRpc.LocalRpcBase
{
    public override Task<GetConnectedReply> GetConnected(GetConnectedRequest request, ServerCallContext context)
        => Task.FromResult(account);
}
