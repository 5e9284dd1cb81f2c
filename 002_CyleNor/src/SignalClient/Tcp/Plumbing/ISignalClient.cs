/*
 * Declares a client that connects to a signal server named by DNS and reports whether it is
 * connected.
 */
using System.Net;


namespace CyleNor.SignalClient.Tcp.Plumbing;

interface ISignalClient
{
    bool IsConnected { get; }

    void Connect(IPEndPoint routedEndPoint, DnsEndPoint signalServerEndPoint, int sourcePort = 0, CancellationToken cancellationToken = default);
}
