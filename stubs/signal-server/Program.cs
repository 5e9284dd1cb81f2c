// Stands in for the signal server host, which is not on this machine (see SignalServerStandIn.cs).
// Arguments: --access-token <token> --refresh-token <Base64 of 32 bytes or more> [--port 34160]
//        or: --keys-file <file> [--port 34160]: the tokens the cloud stand-in last issued (its --signal-keys file)
// The client reaches it through Client.Settings.SignalServerHosts (for example 127.0.0.1 and the port) and the
// same two tokens in Client.Settings.
using SignalServerStandIn;

string Arg(string name, string? fallback = null)
{
    var i = Array.IndexOf(args, "--" + name);
    return i >= 0 && i + 1 < args.Length ? args[i + 1] : fallback ?? throw new ArgumentException($"--{name} is required");
}

var keysFile = Arg("keys-file", "");
string[] Keys() => File.Exists(keysFile) ? File.ReadAllText(keysFile).Split(' ', StringSplitOptions.TrimEntries) : ["", ""];
var keys = keysFile != "" ? Keys() : [Arg("access-token"), Arg("refresh-token")];
using var server = new SignalServer(keys[0], keys[1], int.Parse(Arg("port", "34160")));
if (keysFile != "")
    _ = Task.Run(async () =>
    {
        for (; ; await Task.Delay(500))
            if (Keys() is [var access, var refresh] && access != keys[0])
                server.SetTokens((keys = [access, refresh])[0], refresh);
    });
Console.WriteLine($"Signal server stand-in listening on UDP 127.0.0.1:{server.Port}. Ctrl+C stops it.");
var stop = new TaskCompletionSource();
Console.CancelKeyPress += (_, e) => { e.Cancel = true; stop.TrySetResult(); };
server.PacketReceived += p => Console.WriteLine($"{DateTime.Now:HH:mm:ss.fff} {p.PacketType} #{p.PacketIndex} {p.PacketId}");
await stop.Task;
