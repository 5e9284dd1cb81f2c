using System.Net;

namespace CyleNor.Signal.Udp.Plumbing;

/// <summary>
/// Receives UDP packets, and gets the local port too since one listener may serve several ports.
/// </summary>
public interface ISignalListener
{
    /// <summary>
    /// Called when a packet is received.
    /// </summary>
    /// <param name="data">The data segment received.</param>
    /// <param name="ipEndPoint">The source endpoint where the packet came from.</param>
    /// <param name="onPort">The local port on which the packet was received.</param>
    void ReceivedPacket(ArraySegment<byte> data, IPEndPoint ipEndPoint, int onPort);
}
