using System.Buffers;

namespace CyleNor.Signal.Tcp.Plumbing.Packets.Plumbing;

/// <summary>
/// Represents packet information that can be parsed from binary data.
/// Implementations must be structs to enforce no internal state in static methods.
/// </summary>
/// <typeparam name="T">The struct type that implements packet parsing.</typeparam>
interface ITcpPacketInfo<T> where T : struct
{
    /// <summary>
    /// Attempts to parse a packet from the provided buffer.
    /// </summary>
    /// <param name="data">The buffer containing packet data to parse.</param>
    /// <param name="packetInfo">
    /// When successful, contains the parsed packet information.
    /// When parsing fails or data is insufficient, this will be null.
    /// </param>
    /// <returns>The result indicating whether parsing succeeded, failed, or needs more data.</returns>
    static abstract ParseResult TryParse(ReadOnlySequence<byte> data, out T? packetInfo);
}

/// <summary>
/// Represents the result of attempting to parse a TCP packet from buffered data.
/// Used to determine whether packet parsing succeeded, failed, or requires additional data.
/// </summary>
public enum ParseResult
{
    /// <summary>
    /// The packet was successfully parsed.
    /// </summary>
    Success,
    /// <summary>
    /// There is insufficient data in the buffer to parse a complete packet.
    /// </summary>
    InsufficientData,
    /// <summary>
    /// The data in the buffer is malformed and cannot be parsed as a valid packet.
    /// </summary>
    Invalid
}
