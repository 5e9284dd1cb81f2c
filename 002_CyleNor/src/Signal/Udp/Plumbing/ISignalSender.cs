using System.Net;

namespace CyleNor.Signal.Udp.Plumbing;

/// <summary>
/// Interface for sending data over a signal connection.
/// Provides a synchronous API that returns immediately if the send socket is not available.
/// </summary>
public interface ISignalSender
{
    /// <summary>
    /// Attempts to send data to the specified endpoint synchronously.
    /// Returns <see cref="SendResult.Success"/> on success, or another value indicating failure.
    /// </summary>
    /// <param name="endPoint">The destination endpoint.</param>
    /// <param name="data">The data to send.</param>
    /// <returns>The result of the send attempt.</returns>
    public SendResult TrySendData(IPEndPoint endPoint, Memory<byte> data);

    /// <summary>
    /// Lets callers tell a lost packet apart from one that was never attempted. NotOwned and
    /// Dropped mean this sender did nothing with the data, while Failed means an attempt was made
    /// and did not succeed. A caller may retry elsewhere on NotOwned and simply drop the packet on
    /// Dropped.
    /// </summary>
    public enum SendResult
    {
        /// <summary>
        /// Returned if the send was completed successfully.
        /// </summary>
        Success,
        /// <summary>
        /// Returned if the send operation failed for any reason.
        /// </summary>
        Failed,
        /// <summary>
        /// Returned if this sender does not own the source IP it is trying to send through.
        /// </summary>
        NotOwned,
        /// <summary>
        /// Returned if the data was dropped because the send socket is not available.
        /// </summary>
        Dropped
    }
}
