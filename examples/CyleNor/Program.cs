// Connects the signal client to a signal server and prints what the Controller reports:
//   dotnet run --project stubs/signal-server/SignalServer.csproj -- --access-token <t> --refresh-token <Base64 of 32+ bytes> &
//   dotnet run --project examples/CyleNor -- 127.0.0.1:34160 <t> <Base64 of 32+ bytes>
// The client is pointed at the server through Client.Settings (hosts, the two tokens, an installation id),
// started, and stopped (telling the server) once connected and the packet size is probed.
using System.Net;
using CyleNor;
using CyleNor.SignalClient;

if (args.Length != 3 || !TryParseHost(args[0], out var host))
{
    Console.Error.WriteLine("Usage: CyleNor.Example <host:port> <access token> <refresh token>");
    return 2;
}

Client.Settings.SignalServerHosts = [host];
Client.Settings.AccessToken = args[1];
Client.Settings.RefreshToken = args[2];
Client.Settings.InstallationId = Guid.NewGuid();

using var connected = new ManualResetEventSlim();
Console.WriteLine($"Starting the signal client against {host.Host}:{host.Port} (installation {Client.Settings.InstallationId})");
Client.Start(new Callbacks { SignalServer_Connected = connected.Set });
var controller = Client.Controller!;
try
{
    if (!connected.Wait(TimeSpan.FromSeconds(15)))
    {
        Console.Error.WriteLine("Not connected within 15 seconds (is the server running, are the tokens the same?).");
        return 1;
    }
    Console.WriteLine($"Connected over {controller.ActiveTransport} to {controller.ServerIpEndPoint}, hello round trip {controller.HelloRoundTripMs:0.0} ms");

    // Over UDP the Controller probes larger packet sizes after connecting; give it a moment.
    var first = controller.Mtu;
    SpinWait.SpinUntil(() => controller.Mtu != first, TimeSpan.FromSeconds(3));
    Console.WriteLine(controller.Mtu is { } mtu
        ? $"MTU: {mtu.MaximumPacketSize} bytes, fragmenting {(mtu.CanFragment ? "allowed" : "not allowed")}"
        : "MTU: not used on this transport");
    return 0;
}
finally
{
    Client.Stop(waitForAcknowledge: true, sendShutdown: true);
    Console.WriteLine($"Stopped (connected: {controller.IsConnected}).");
}

static bool TryParseHost(string text, out DnsEndPoint host)
{
    var colon = text.LastIndexOf(':');
    host = null!;
    if (colon <= 0 || !int.TryParse(text[(colon + 1)..], out var port))
        return false;
    host = new DnsEndPoint(text[..colon], port);
    return true;
}
