/*
 * Builds and recognises the fixed hello frame: 16 magic bytes taken from the GUID's byte form,
 * followed by a big-endian 32-bit version. CreateFrame hands out one frame that is built once at
 * type initialisation. TryParse checks a possibly multi-segment buffer against the same magic
 * bytes and the single supported version.
 */
using CyleNor.Signal.Tcp.Plumbing.Packets.Plumbing;
using System;
using System.Buffers;
using System.Buffers.Binary;
using System.Runtime.CompilerServices;

namespace CyleNor.Signal.Tcp.Plumbing.Packets
{
    public readonly struct TcpHelloPacketInfo : ITcpPacketInfo<TcpHelloPacketInfo>
    {
        public static readonly byte[] MagicNumberBytes = Guid.Parse("{5C63854D-A076-4D70-98B8-61E24E576BEF}").ToByteArray();

        /// <summary>
        /// The 16 magic bytes plus a 4-byte version give 20.
        /// </summary>
        public const int PacketLength = 20;

        private const int CurrentVersion = 1;

        /// <summary>
        /// Static initialisers run in text order, so MagicNumberBytes is already set when this
        /// runs; moving this line above it would pass null.
        /// </summary>
        private static readonly byte[] CurrentPacketBytes = CreateCurrentPacketBytes(MagicNumberBytes);

        public int Version { get; }

        private TcpHelloPacketInfo(int version)
        {
            Version = version;
        }

        /// <summary>
        /// Returns the same cached array on every call, so sending a hello allocates nothing.
        /// </summary>
        public static ReadOnlyMemory<byte> CreateFrame()
        {
            return CurrentPacketBytes;
        }

        private static byte[] CreateCurrentPacketBytes(byte[] magicNumberBytes)
        {
            byte[] packet = new byte[PacketLength];
            magicNumberBytes.CopyTo(packet.AsMemory());
            BinaryPrimitives.WriteInt32BigEndian(packet.AsSpan(magicNumberBytes.Length, sizeof(int)), CurrentVersion);
            return packet;
        }

        public static ParseResult TryParse(
            ReadOnlySequence<byte> data,
            out TcpHelloPacketInfo? helloPacketInfo)
        {
            helloPacketInfo = null;

            // Checking the full length first means a short buffer reports InsufficientData rather
            // than Invalid, even when its magic bytes are still incomplete.
            if (data.Length < PacketLength)
                return ParseResult.InsufficientData;

            SequenceReader<byte> reader = new SequenceReader<byte>(data);

            ReadOnlySpan<byte> expectedMagicNumberBytes = MagicNumberBytes;
            // When the first segment holds all 16 magic bytes, they are compared in place.
            // Otherwise they span segments and are copied into a stack buffer; TryCopyTo does not
            // advance the reader, hence the explicit Advance.
            if (reader.UnreadSpan.Length >= expectedMagicNumberBytes.Length)
            {
                if (!reader.UnreadSpan.StartsWith(expectedMagicNumberBytes))
                    return ParseResult.Invalid;

                reader.Advance(expectedMagicNumberBytes.Length);
            }
            else
            {
                Span<byte> magicNumberBytes = stackalloc byte[MagicNumberBytes.Length];
                if (!reader.TryCopyTo(magicNumberBytes) || !magicNumberBytes.SequenceEqual(expectedMagicNumberBytes))
                    return ParseResult.Invalid;

                reader.Advance(expectedMagicNumberBytes.Length);
            }

            if (!reader.TryReadBigEndian(out int version))
                return ParseResult.InsufficientData;

            // Any version other than 1 is rejected, older as well as newer.
            if (version != CurrentVersion)
                return ParseResult.Invalid;

            helloPacketInfo = new TcpHelloPacketInfo(version);
            return ParseResult.Success;
        }
    }
}
