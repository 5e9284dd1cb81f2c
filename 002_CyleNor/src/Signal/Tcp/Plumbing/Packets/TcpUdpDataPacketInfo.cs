/*
 * Frames and parses length-prefixed data packets. CreateFrame writes a 4-byte big-endian payload
 * length followed by the payload. TryParse reads that header back from a possibly fragmented
 * sequence and copies out the payload. Both sides cap the payload at MaxDataLength, so any frame
 * built here fits the parser's limit.
 */
using System;
using System.Buffers;
using System.Buffers.Binary;
using CyleNor.Signal.Tcp.Plumbing.Packets.Plumbing;

namespace CyleNor.Signal.Tcp.Plumbing.Packets;

public readonly struct TcpUdpDataPacketInfo : ITcpPacketInfo<TcpUdpDataPacketInfo>
{
    private const uint MaxDataLength = 1048576u;

    public const int HeaderLength = sizeof(int);
    public uint Length { get; }
    public byte[] Data { get; }

    private TcpUdpDataPacketInfo(uint length, byte[] data)
    {
        Length = length;
        Data = data;
    }

    public static byte[] CreateFrame(ReadOnlySpan<byte> data)
    {
        if (data.Length > MaxDataLength)
            throw new ArgumentOutOfRangeException(nameof(data), data.Length, $"TCP UDP-data packet payload exceeded the maximum supported size of {MaxDataLength} bytes.");

        var frame = new byte[HeaderLength + data.Length];
        var frameSpan = frame.AsSpan();

        // A 3-byte payload gives header bytes 00 00 00 03, then the payload, 7 bytes in total.
        BinaryPrimitives.WriteInt32BigEndian(frameSpan[..HeaderLength], data.Length);

        data.CopyTo(frameSpan[HeaderLength..]);

        return frame;
    }

    public static ParseResult TryParse(ReadOnlySequence<byte> data, out TcpUdpDataPacketInfo? packetInfo)
    {
        packetInfo = null;

        if (data.Length < HeaderLength)
            return ParseResult.InsufficientData;

        var reader = new SequenceReader<byte>(data);

        if (!reader.TryReadBigEndian(out int dataLength))
            return ParseResult.Invalid;

        // The header is read as a signed int, so a negative value is rejected here before the cast
        // to uint could turn it into a huge length.
        if (dataLength < 0)
            return ParseResult.Invalid;

        var length = (uint)dataLength;

        if (length > MaxDataLength)
            return ParseResult.Invalid;

        var dataBuffer = new byte[length];

        // A payload that has only partly arrived yields InsufficientData rather than Invalid,
        // signalling that more bytes are needed.
        if (!reader.TryCopyTo(dataBuffer))
            return ParseResult.InsufficientData;

        packetInfo = new TcpUdpDataPacketInfo(length, dataBuffer);

        return ParseResult.Success;
    }
}
