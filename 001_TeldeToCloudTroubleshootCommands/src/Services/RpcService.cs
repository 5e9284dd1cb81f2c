/*
 * Calls the local service's GetConnected over gRPC on a Unix domain socket with TLS, and records
 * how far each stage (transport, TLS, gRPC) got, so a failed call still yields diagnostics. The
 * socket connect callback and the certificate validation callback write into the shared Stages
 * object. GetConnectedWithDiagnosticsAsync replaces that object before each call and turns it into
 * LocalRpcConnectionInfo at the end. GetServiceProcessIdAsync finds the service's pid separately,
 * from the service manager or from the socket's peer credentials.
 */
using System.Diagnostics;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using Grpc.Core;
using Grpc.Net.Client;
using Serilog;
using TeldeTo.Cloud.Comm.Rpc;
using TeldeTo.Cloud.TroubleshootCommands.DataCollections;
using TeldeTo.Cloud.TroubleshootCommands.DataCollections.Plumbing;
using TeldeTo.Cloud.TroubleshootCommands.Info;

namespace TeldeTo.Cloud.TroubleshootCommands.Services;

/// <summary>
/// The local service's gRPC endpoint: TLS over the service's Unix socket, the service's certificate
/// pinned by the thumbprint of the certificate it publishes in its state folder.
/// </summary>
internal sealed class RpcService : IDisposable
{
    private static readonly ILogger _logger = Log.ForContext<RpcService>();

    public const string CertificateFileName = "LocalRpc.cer";

    /// <summary>
    /// Applied as an absolute deadline, so a service that accepts the connection but never answers
    /// fails the call with DeadlineExceeded.
    /// </summary>
    private static readonly TimeSpan CallTimeout = TimeSpan.FromSeconds(30);

    private GrpcChannel? _channel;
    private Stages _stages = new();

    internal RpcService(string socketPath, string pinnedCertificatePath)
    {
        SocketPath = socketPath;
        PinnedCertificatePath = pinnedCertificatePath;
    }

    public string SocketPath { get; }

    public string PinnedCertificatePath { get; }

    public string Endpoint => "unix:" + SocketPath;

    public static RpcService Create()
    {
        return new RpcService(
            OperatingSystem.IsMacOS() ? UnixLocalRpcDiagnostics.MacOsSocketPath : UnixLocalRpcDiagnostics.LinuxSocketPath,
            Path.Join(new DataCollectionBase.DirectoriesInfo().ServiceStatePath, CertificateFileName));
    }

    /// <summary>
    /// Calls GetConnected. A failure is returned, never thrown, with the diagnostics of each stage;
    /// only cancellation throws.
    /// </summary>
    public async Task<LocalRpcAccountLookupInfo> GetConnectedWithDiagnosticsAsync(CancellationToken cancellationToken)
    {
        // A fresh Stages for each call keeps records from an earlier attempt out of this result.
        _stages = new Stages();
        var stopwatch = Stopwatch.StartNew();
        try
        {
            // This throw reaches the general catch below, which gives a failed result with
            // Transport Failed and TLS NotReached.
            if (OperatingSystem.IsWindows())
                throw new PlatformNotSupportedException("The local service's transport on Windows is not known.");

            _channel ??= CreateChannel();
            var client = new LocalRpc.LocalRpcClient(_channel);
            var reply = await client.GetConnectedAsync(new GetConnectedRequest(),
                deadline: DateTime.UtcNow + CallTimeout, cancellationToken: cancellationToken);

            _stages.Grpc = new LocalRpcGrpcInfo(DiagnosticStageState.Succeeded, stopwatch.ElapsedMilliseconds,
                StatusCode.OK.ToString(), reply.IsConnected, null);
            return new LocalRpcAccountLookupInfo(reply, _stages.ToInfo(Endpoint), null);
        }
        catch (Exception ex) when (cancellationToken.IsCancellationRequested)
        {
            // Any exception raised while the token is cancelled, whatever its type, becomes one
            // OperationCanceledException with the original as its inner exception.
            throw new OperationCanceledException("The local service call was canceled.", ex, cancellationToken);
        }
        catch (Exception ex)
        {
            _logger.Debug(ex, "GetConnected on {Endpoint} failed.", Endpoint);
            // Keeps the record ConnectAsync wrote. Only when the socket stage recorded nothing, as
            // on Windows, is it marked Failed here with this exception's type.
            _stages.Transport ??= new LocalRpcTransportInfo(DiagnosticStageState.Failed, null, null, ex.GetType().FullName);
            // A handshake that failed, or was refused by the pin, is the TLS stage's failure.
            Exception? tlsException = FindException<AuthenticationException>(ex);
            // TLS is blamed only when the socket connected and validation did not succeed. A
            // failed pin record is kept and gets the exception type; if there is no record, a
            // Failed one is made. E.g. with transport Succeeded, Tls null and an inner
            // AuthenticationException, Tls becomes Failed with that type.
            if (_stages.Transport.State == DiagnosticStageState.Succeeded && _stages.Tls?.State != DiagnosticStageState.Succeeded)
                _stages.Tls = (_stages.Tls ?? new LocalRpcTlsInfo(DiagnosticStageState.Failed, [], null, null))
                    with { State = DiagnosticStageState.Failed, ExceptionType = (tlsException ?? ex).GetType().FullName };
            // A status code is given only for an RpcException, such as Unavailable or
            // DeadlineExceeded; for any other exception it is null.
            _stages.Grpc = new LocalRpcGrpcInfo(DiagnosticStageState.Failed, stopwatch.ElapsedMilliseconds,
                (ex as RpcException)?.StatusCode.ToString(), null, ex.GetType().FullName);
            return new LocalRpcAccountLookupInfo(null, _stages.ToInfo(Endpoint), ex);
        }
    }

    /// <summary>
    /// Asks the service manager (systemd, or launchd on macOS) for its layout and the service's properties.
    /// </summary>
    internal Func<CancellationToken, Task<UnixServiceManagerInfo>> ServiceManager { get; init; } = UnixLocalRpcDiagnostics.CollectServiceManagerAsync;

    // The socket options of the peer's credentials (Linux) and pid (macOS).
    private const int SOL_SOCKET = 1;
    private const int SO_PEERCRED = 17;
    private const int SOL_LOCAL = 0;
    private const int LOCAL_PEERPID = 2;

    /// <summary>
    /// The process id of the service at the other end of the socket: where the service manager owns the socket
    /// (systemd's socket unit, launchd's Sockets) the peer is the manager, which names the service's main pid;
    /// where the service listens itself, the pid in the socket's peer credentials.
    /// </summary>
    public async Task<int> GetServiceProcessIdAsync(CancellationToken cancellationToken)
    {
        // Opens a connection of its own, apart from the gRPC channel, so that its peer credentials
        // describe whoever serves this socket.
        using var socket = new Socket(AddressFamily.Unix, SocketType.Stream, ProtocolType.Unspecified);
        await socket.ConnectAsync(new UnixDomainSocketEndPoint(SocketPath), cancellationToken);

        UnixServiceManagerInfo? serviceManager = null;
        // If the service manager cannot be asked, the error is logged and the peer-credential path
        // below is used; cancellation still propagates.
        try
        {
            serviceManager = await ServiceManager(cancellationToken);
        }
        catch (Exception ex) when (!cancellationToken.IsCancellationRequested)
        {
            _logger.Debug(ex, "Unable to ask the service manager for the service's process.");
        }
        // With a managed socket the peer is the manager, so the pid comes from MainPID or Pid. A
        // missing, unparsable, zero or negative value throws instead of falling back to the peer
        // credentials.
        if (serviceManager?.Layout == "ManagedSocket")
            return serviceManager.Properties.FirstOrDefault(property => property.Name is "MainPID" or "Pid")?.Value is { } value
                && int.TryParse(value, out var mainProcessId) && mainProcessId > 0
                    ? mainProcessId
                    : throw new InvalidOperationException($"The service manager ({serviceManager.Manager}) owns the socket but names no running service process.");

        // Twelve bytes hold Linux's ucred (pid, uid and gid as three 32-bit values); macOS fills
        // only the first four. Either way the pid is the first int, read in the machine's byte
        // order.
        var credentials = new byte[12];
        if (OperatingSystem.IsLinux())
            socket.GetRawSocketOption(SOL_SOCKET, SO_PEERCRED /* pid, uid, gid */, credentials);
        else if (OperatingSystem.IsMacOS())
            socket.GetRawSocketOption(SOL_LOCAL, LOCAL_PEERPID, credentials.AsSpan(0, 4));
        else
            throw new PlatformNotSupportedException();

        return BitConverter.ToInt32(credentials, 0);
    }

    private GrpcChannel CreateChannel()
    {
        var handler = new SocketsHttpHandler
        {
            ConnectCallback = ConnectAsync,
            SslOptions = new SslClientAuthenticationOptions
            {
                RemoteCertificateValidationCallback = (_, certificate, _, errors) =>
                {
                    // Names each flag set in errors; e.g. chain errors plus a name mismatch give
                    // two names. They are only recorded, because acceptance rests on the pin
                    // alone.
                    var policyErrors = Enum.GetValues<SslPolicyErrors>()
                        .Where(error => error != SslPolicyErrors.None && errors.HasFlag(error))
                        .Select(error => error.ToString()).ToArray();
                    // The server certificate's SHA-256 hash must equal, ignoring case, the hash of
                    // the published certificate file. If the file cannot be read, the pin is null
                    // and the handshake is refused. The record written next lets the catch above
                    // tell a pin refusal apart.
                    var thumbprintMatched = certificate != null && GetPinnedThumbprint() is { } pinned
                        && string.Equals(certificate.GetCertHashString(HashAlgorithmName.SHA256), pinned, StringComparison.OrdinalIgnoreCase);
                    _stages.Tls = new LocalRpcTlsInfo(thumbprintMatched ? DiagnosticStageState.Succeeded : DiagnosticStageState.Failed,
                        policyErrors, thumbprintMatched, null);
                    return thumbprintMatched;
                },
            },
        };
        // The host name only fills the request; ConnectAsync opens the socket.
        return GrpcChannel.ForAddress("https://localhost", new GrpcChannelOptions { HttpHandler = handler });
    }

    private async ValueTask<Stream> ConnectAsync(SocketsHttpConnectionContext context, CancellationToken cancellationToken)
    {
        var socket = new Socket(AddressFamily.Unix, SocketType.Stream, ProtocolType.Unspecified);
        try
        {
            await socket.ConnectAsync(new UnixDomainSocketEndPoint(SocketPath), cancellationToken);
            // Marked Succeeded as soon as the socket connects, before TLS, so a later handshake
            // failure is put on the TLS stage.
            _stages.Transport = new LocalRpcTransportInfo(DiagnosticStageState.Succeeded, null, null, null);
            return new NetworkStream(socket, ownsSocket: true);
        }
        catch (Exception ex)
        {
            var socketException = ex as SocketException;
            // The socket fields are filled only for a SocketException, e.g. a missing socket file
            // or a refused connection. The socket is disposed here because no stream took
            // ownership of it.
            _stages.Transport = new LocalRpcTransportInfo(DiagnosticStageState.Failed,
                socketException?.SocketErrorCode.ToString(), socketException?.NativeErrorCode, ex.GetType().FullName);
            socket.Dispose();
            throw;
        }
    }

    private string? GetPinnedThumbprint()
    {
        try
        {
            // Read again on each validation, so a certificate the service replaces counts from the
            // next handshake; read errors return null.
            using var certificate = X509CertificateLoader.LoadCertificateFromFile(PinnedCertificatePath);
            return certificate.GetCertHashString(HashAlgorithmName.SHA256);
        }
        catch (Exception ex)
        {
            _logger.Debug(ex, "Unable to read the local service's certificate {Path}.", PinnedCertificatePath);
            return null;
        }
    }

    private static T? FindException<T>(Exception? ex) where T : Exception
    {
        for (; ex != null; ex = ex.InnerException)
            if (ex is T found)
                return found;
        return null;
    }

    public void Dispose()
    {
        _channel?.Dispose();
    }

    /// <summary>
    /// Each stage as far as the last call reached it; unset stages are NotReached.
    /// </summary>
    private sealed class Stages
    {
        public LocalRpcTransportInfo? Transport;
        public LocalRpcTlsInfo? Tls;
        public LocalRpcGrpcInfo? Grpc;

        /// <summary>
        /// Stages that no callback or catch reached are reported as NotReached.
        /// </summary>
        public LocalRpcConnectionInfo ToInfo(string endpoint) => new(
            endpoint,
            Transport ?? new LocalRpcTransportInfo(DiagnosticStageState.NotReached, null, null, null),
            Tls ?? new LocalRpcTlsInfo(DiagnosticStageState.NotReached, [], null, null),
            Grpc ?? new LocalRpcGrpcInfo(DiagnosticStageState.NotReached, null, null, null, null));
    }
}
