using Serilog;
using System.Buffers;
using System.Buffers.Binary;
using System.Net;
using System.Numerics;
using System.Text;
using CyleNor.Signal.Tcp.Plumbing.Packets.Plumbing;

namespace CyleNor.Signal.Tcp.Plumbing.Packets;
#nullable enable

/// <summary>
/// Represents the fixed PROXY protocol v2 header.
/// </summary>
public readonly struct TcpProxyV2HeaderPacketInfo : ITcpPacketInfo<TcpProxyV2HeaderPacketInfo>
{
    /// <summary>
    /// Shared by every instance; it is not used in the code shown here.
    /// </summary>
    private static ILogger _logger = Log.ForContext<TcpProxyV2HeaderPacketInfo>();

    /// <summary>
    /// Maximum TLV data length that will be copied to the heap after validation or CRC verification.
    /// </summary>
    private const int MaxTlvDataLength = 10 * 1024;

    /// <summary>
    /// Maximum size for stack allocation. Larger buffers use ArrayPool.
    /// </summary>
    private const int MaxStackAllocation = 1024;

    /// <summary>
    /// The only PROXY protocol version value accepted by this parser.
    /// </summary>
    private const byte CurrentVersion = 0x02;

    /// <summary>
    /// The fixed v2 header length.
    /// </summary>
    public const int FixedHeaderLength = 16;

    /// <summary>
    /// The PROXY protocol v2 signature length in bytes.
    /// </summary>
    private const int SignatureLength = 12;

    /// <summary>
    /// The IPv4 address block length in bytes.
    /// </summary>
    private const int IPv4AddressBlockLength = 12;

    /// <summary>
    /// The IPv6 address block length in bytes.
    /// </summary>
    private const int IPv6AddressBlockLength = 36;

    /// <summary>
    /// The PROXY protocol v2 signature bytes.
    /// </summary>
    public static readonly byte[] SignatureBytes =
    [
        0x0D, 0x0A, 0x0D, 0x0A, 0x00, 0x0D, 0x0A, 0x51, 0x55, 0x49, 0x54, 0x0A
    ];

    /// <summary>
    /// The protocol version, always 2 for this parser.
    /// </summary>
    public int Version => CurrentVersion;

    /// <summary>
    /// The PROXY protocol command.
    /// </summary>
    public TcpProxyV2Command Command { get; }

    /// <summary>
    /// The PROXY protocol address family.
    /// </summary>
    public TcpProxyV2AddressFamily AddressFamily { get; }

    /// <summary>
    /// The transport protocol associated with the address family.
    /// </summary>
    public TcpProxyV2TransportProtocol TransportProtocol { get; }

    /// <summary>
    /// The length of the address block and TLV block.
    /// </summary>
    public ushort Length { get; }

    /// <summary>
    /// The source IP address. Null for local commands or unspecified address family.
    /// </summary>
    public IPAddress? SourceAddress { get; }

    /// <summary>
    /// The destination IP address. Null for local commands or unspecified address family.
    /// </summary>
    public IPAddress? DestinationAddress { get; }

    /// <summary>
    /// The source port for IPv4/IPv6 transport layers.
    /// </summary>
    public ushort? SourcePort { get; }

    /// <summary>
    /// The destination port for IPv4/IPv6 transport layers.
    /// </summary>
    public ushort? DestinationPort { get; }

    /// <summary>
    /// The parsed TLVs.
    /// </summary>
    public TcpProxyV2TlvInfo[] Tlvs { get; }

    /// <summary>
    /// The raw TLV data for validation.
    /// </summary>
    public byte[] TlvData { get; }

    /// <summary>
    /// Stores parsed fields only; it does no checks, so callers must validate the bytes first.
    /// </summary>
    private TcpProxyV2HeaderPacketInfo(
        TcpProxyV2Command command,
        TcpProxyV2AddressFamily addressFamily,
        TcpProxyV2TransportProtocol transportProtocol,
        ushort length,
        IPAddress? sourceAddress,
        IPAddress? destinationAddress,
        ushort? sourcePort,
        ushort? destinationPort,
        TcpProxyV2TlvInfo[] tlvs,
        byte[] tlvData)
    {
        Command = command;
        AddressFamily = addressFamily;
        TransportProtocol = transportProtocol;
        Length = length;
        SourceAddress = sourceAddress;
        DestinationAddress = destinationAddress;
        SourcePort = sourcePort;
        DestinationPort = destinationPort;
        Tlvs = tlvs;
        TlvData = tlvData;
    }

    /// <summary>
    /// Parses the fixed header, the address block and the TLV block. Too few bytes for the header
    /// its length field announces give InsufficientData; anything malformed gives Invalid.
    /// </summary>
    public static ParseResult TryParse(ReadOnlySequence<byte> data, out TcpProxyV2HeaderPacketInfo? packetInfo)
    {
        packetInfo = null;
        // The fixed 16 bytes hold the signature, version and command, family and protocol, and the length.
        if (data.Length < FixedHeaderLength)
        {
            return ParseResult.InsufficientData;
        }

        var reader = new SequenceReader<byte>(data);
        // Anything else in the first 12 bytes is no PROXY v2 header.
        if (!TryReadSignature(ref reader))
        {
            return ParseResult.Invalid;
        }

        // The high nibble is the version, the low one the command.
        if (!reader.TryRead(out byte versionCommand))
        {
            return ParseResult.Invalid;
        }

        // The high nibble is the address family, the low one the transport protocol.
        if (!reader.TryRead(out byte familyProtocol))
        {
            return ParseResult.Invalid;
        }

        // The length of the address block and the TLV block that follow the fixed header.
        if (!TryReadUInt16BigEndian(ref reader, out ushort length))
        {
            return ParseResult.Invalid;
        }

        // Only version 2 is accepted.
        if (versionCommand >> 4 != CurrentVersion)
        {
            return ParseResult.Invalid;
        }

        // Only LOCAL and PROXY are defined.
        if (!TryParseCommand((byte)(versionCommand & 0x0F), out var command))
        {
            return ParseResult.Invalid;
        }

        // Unspecified, IPv4, IPv6 and Unix are defined; Unix is refused below.
        if (!TryParseAddressFamily((byte)(familyProtocol >> 4), out var addressFamily))
        {
            return ParseResult.Invalid;
        }

        // Unspecified, stream and datagram are defined.
        if (!TryParseTransportProtocol((byte)(familyProtocol & 0x0F), out var transportProtocol))
        {
            return ParseResult.Invalid;
        }

        int addressBlockLength = GetAddressBlockLength(addressFamily, transportProtocol);
        // A pairing of family and protocol this parser does not accept.
        if (addressBlockLength < 0)
        {
            return ParseResult.Invalid;
        }

        // The length must at least cover the address block the family calls for.
        if (length < addressBlockLength)
        {
            return ParseResult.Invalid;
        }

        // The header is whole only once the address and TLV blocks have arrived too.
        if (data.Length < FixedHeaderLength + length)
        {
            return ParseResult.InsufficientData;
        }

        int tlvLength = length - addressBlockLength;
        // TLV data is copied to the heap, so its size is capped.
        if (tlvLength > MaxTlvDataLength)
        {
            return ParseResult.Invalid;
        }

        IPAddress? sourceAddress = null;
        IPAddress? destinationAddress = null;
        ushort? sourcePort = null;
        ushort? destinationPort = null;
        if (addressBlockLength > 0)
        {
            int addressLength = addressFamily == TcpProxyV2AddressFamily.IPv4 ? 4 : 16;
            // The source address comes first.
            if (!TryReadIPAddress(ref reader, addressLength, out var source))
            {
                return ParseResult.Invalid;
            }

            // Then the destination address.
            if (!TryReadIPAddress(ref reader, addressLength, out var destination))
            {
                return ParseResult.Invalid;
            }

            // Then the source port.
            if (!TryReadUInt16BigEndian(ref reader, out ushort sPort))
            {
                return ParseResult.Invalid;
            }

            // Then the destination port.
            if (!TryReadUInt16BigEndian(ref reader, out ushort dPort))
            {
                return ParseResult.Invalid;
            }

            // A LOCAL command keeps no addresses; the block is only skipped.
            if (command == TcpProxyV2Command.Proxy)
            {
                sourceAddress = source;
                destinationAddress = destination;
                sourcePort = sPort;
                destinationPort = dPort;
            }
        }

        var tlvData = new byte[tlvLength];
        // The rest of the header is the TLV block.
        if (!reader.TryCopyTo(tlvData))
        {
            return ParseResult.Invalid;
        }

        // A CRC32C TLV, when there is one, must match the header.
        if (!TryValidateCrc32C(data, length, addressBlockLength, tlvData))
        {
            return ParseResult.Invalid;
        }

        // Every TLV, and every known one's value, must be well formed.
        if (!TryParseTlvs(tlvData, out var tlvs))
        {
            return ParseResult.Invalid;
        }

        packetInfo = new TcpProxyV2HeaderPacketInfo(command, addressFamily, transportProtocol, length,
            sourceAddress, destinationAddress, sourcePort, destinationPort, tlvs, tlvData);
        return ParseResult.Success;
    }

    /// <summary>
    /// Represents the PROXY protocol v2 transport command.
    /// </summary>
    public enum TcpProxyV2Command : byte
    {
        /// <summary>LOCAL (health check or administrative command)</summary>
        Local = 0x00,

        /// <summary>PROXY (incoming connection with original addressing intact)</summary>
        Proxy = 0x01
    }

    /// <summary>
    /// Represents the PROXY protocol v2 address family.
    /// </summary>
    public enum TcpProxyV2AddressFamily : byte
    {
        /// <summary>Unspecified</summary>
        Unspecified = 0x00,

        /// <summary>IPv4</summary>
        IPv4 = 0x01,

        /// <summary>IPv6</summary>
        IPv6 = 0x02,

        /// <summary>UNIX stream socket</summary>
        Unix = 0x03
    }

    /// <summary>
    /// Represents the PROXY protocol v2 transport protocol.
    /// </summary>
    public enum TcpProxyV2TransportProtocol : byte
    {
        /// <summary>Unspecified</summary>
        Unspecified = 0x00,

        /// <summary>STREAM (TCP)</summary>
        Stream = 0x01,

        /// <summary>DGRAM (UDP)</summary>
        Datagram = 0x02
    }

    /// <summary>
    /// Represents known PROXY protocol v2 TLV types.
    /// </summary>
    public enum TcpProxyV2TlvType : byte
    {
        /// <summary>PP2_TYPE_ALPN</summary>
        Alpn = 0x01,

        /// <summary>PP2_TYPE_AUTHORITY</summary>
        Authority = 0x02,

        /// <summary>PP2_TYPE_CRC32C</summary>
        Crc32C = 0x03,

        /// <summary>PP2_TYPE_NOOP</summary>
        Noop = 0x04,

        /// <summary>PP2_TYPE_UNIQUE_ID</summary>
        UniqueId = 0x05,

        /// <summary>PP2_TYPE_SSL</summary>
        Ssl = 0x20,

        /// <summary>PP2_TYPE_NETNS</summary>
        Netns = 0x30
    }

    /// <summary>
    /// Represents known SSL sub-TLV types.
    /// </summary>
    public enum TcpProxyV2SslSubTlvType : byte
    {
        /// <summary>PP2_SUBTYPE_SSL_VERSION</summary>
        Version = 0x21,

        /// <summary>PP2_SUBTYPE_SSL_CN</summary>
        CommonName = 0x22,

        /// <summary>PP2_SUBTYPE_SSL_CIPHER</summary>
        Cipher = 0x23,

        /// <summary>PP2_SUBTYPE_SSL_SIG_ALG</summary>
        SignatureAlgorithm = 0x24,

        /// <summary>PP2_SUBTYPE_SSL_KEY_ALG</summary>
        KeyAlgorithm = 0x25
    }

    /// <summary>
    /// Represents SSL client certificate status bit flags.
    /// </summary>
    [Flags]
    public enum TcpProxyV2SslClientFlags : byte
    {
        /// <summary>No flags.</summary>
        None = 0x00,

        /// <summary>PP2_CLIENT_SSL</summary>
        Ssl = 0x01,

        /// <summary>PP2_CLIENT_CERT_CONN</summary>
        CertificateOnConnection = 0x02,

        /// <summary>PP2_CLIENT_CERT_SESSION</summary>
        CertificateOnSession = 0x04
    }

    /// <summary>
    /// Information about a TCP Proxy v2 TLV.
    /// </summary>
    public readonly struct TcpProxyV2TlvInfo
    {
        /// <summary>
        /// The TLV type byte.
        /// </summary>
        public byte Type { get; }

        /// <summary>
        /// The known TLV type when <see cref="Type"/> is defined by PROXY protocol v2.
        /// </summary>
        public TcpProxyV2TlvType? KnownType { get; }

        /// <summary>
        /// The TLV length.
        /// </summary>
        public ushort Length { get; }

        /// <summary>
        /// The TLV value.
        /// </summary>
        public ReadOnlyMemory<byte> Value { get; }

        /// <summary>
        /// ASCII text value, when applicable.
        /// </summary>
        public string? AsciiValue { get; }

        /// <summary>
        /// CRC32C value, when applicable.
        /// </summary>
        public uint? Crc32CValue { get; }

        /// <summary>
        /// Parsed SSL info, when this TLV is an SSL TLV.
        /// </summary>
        public TcpProxyV2SslInfo? SslInfo { get; }

        private TcpProxyV2TlvInfo(
            byte type,
            TcpProxyV2TlvType? knownType,
            ushort length,
            ReadOnlyMemory<byte> value,
            string? asciiValue,
            uint? crc32CValue,
            TcpProxyV2SslInfo? sslInfo)
        {
            Type = type;
            KnownType = knownType;
            Length = length;
            Value = value;
            AsciiValue = asciiValue;
            Crc32CValue = crc32CValue;
            SslInfo = sslInfo;
        }

        /// <summary>
        /// Creates a new <see cref="TcpProxyV2TlvInfo"/> instance.
        /// </summary>
        public static TcpProxyV2TlvInfo Create(
            byte type,
            TcpProxyV2TlvType? knownType,
            ushort length,
            ReadOnlyMemory<byte> value,
            string? asciiValue = null,
            uint? crc32CValue = null,
            TcpProxyV2SslInfo? sslInfo = null)
        {
            return new TcpProxyV2TlvInfo(type, knownType, length, value, asciiValue, crc32CValue, sslInfo);
        }
    }

    /// <summary>
    /// Parsed SSL TLV information.
    /// </summary>
    public readonly struct TcpProxyV2SslInfo
    {
        /// <summary>
        /// SSL client connection flags.
        /// </summary>
        public TcpProxyV2SslClientFlags ClientFlags { get; }

        /// <summary>
        /// SSL client certificate verification result.
        /// </summary>
        public uint Verify { get; }

        /// <summary>
        /// Parsed SSL sub-TLVs.
        /// </summary>
        public TcpProxyV2SslSubTlvInfo[] Tlvs { get; }

        /// <summary>
        /// SSL version, when present.
        /// </summary>
        public string? Version { get; }

        /// <summary>
        /// Common name, when present.
        /// </summary>
        public string? CommonName { get; }

        /// <summary>
        /// Cipher, when present.
        /// </summary>
        public string? Cipher { get; }

        /// <summary>
        /// Signature algorithm, when present.
        /// </summary>
        public string? SignatureAlgorithm { get; }

        /// <summary>
        /// Key algorithm, when present.
        /// </summary>
        public string? KeyAlgorithm { get; }

        private TcpProxyV2SslInfo(
            TcpProxyV2SslClientFlags clientFlags,
            uint verify,
            TcpProxyV2SslSubTlvInfo[] tlvs,
            string? version,
            string? commonName,
            string? cipher,
            string? signatureAlgorithm,
            string? keyAlgorithm)
        {
            ClientFlags = clientFlags;
            Verify = verify;
            Tlvs = tlvs;
            Version = version;
            CommonName = commonName;
            Cipher = cipher;
            SignatureAlgorithm = signatureAlgorithm;
            KeyAlgorithm = keyAlgorithm;
        }

        /// <summary>
        /// Creates a new <see cref="TcpProxyV2SslInfo"/> instance.
        /// </summary>
        public static TcpProxyV2SslInfo Create(
            TcpProxyV2SslClientFlags clientFlags,
            uint verify,
            TcpProxyV2SslSubTlvInfo[] tlvs,
            string? version,
            string? commonName,
            string? cipher,
            string? signatureAlgorithm,
            string? keyAlgorithm)
        {
            return new TcpProxyV2SslInfo(clientFlags, verify, tlvs, version, commonName, cipher, signatureAlgorithm, keyAlgorithm);
        }
    }

    /// <summary>
    /// Parsed SSL sub-TLV information.
    /// </summary>
    public readonly struct TcpProxyV2SslSubTlvInfo
    {
        /// <summary>
        /// The SSL sub-TLV type byte.
        /// </summary>
        public byte Type { get; }

        /// <summary>
        /// The known SSL sub-TLV type when <see cref="Type"/> is defined by PROXY protocol v2.
        /// </summary>
        public TcpProxyV2SslSubTlvType? KnownType { get; }

        /// <summary>
        /// The SSL sub-TLV length.
        /// </summary>
        public ushort Length { get; }

        /// <summary>
        /// The SSL sub-TLV value.
        /// </summary>
        public ReadOnlyMemory<byte> Value { get; }

        /// <summary>
        /// ASCII text value, when applicable.
        /// </summary>
        public string? AsciiValue { get; }

        private TcpProxyV2SslSubTlvInfo(
            byte type,
            TcpProxyV2SslSubTlvType? knownType,
            ushort length,
            ReadOnlyMemory<byte> value,
            string? asciiValue)
        {
            Type = type;
            KnownType = knownType;
            Length = length;
            Value = value;
            AsciiValue = asciiValue;
        }

        /// <summary>
        /// Creates a new <see cref="TcpProxyV2SslSubTlvInfo"/> instance.
        /// </summary>
        public static TcpProxyV2SslSubTlvInfo Create(
            byte type,
            TcpProxyV2SslSubTlvType? knownType,
            ushort length,
            ReadOnlyMemory<byte> value,
            string? asciiValue = null)
        {
            return new TcpProxyV2SslSubTlvInfo(type, knownType, length, value, asciiValue);
        }
    }

    /// <summary>
    /// Returns the address block size the family and protocol call for, or -1 for a pairing this
    /// parser does not accept. Unix sockets always give -1. IPv4 needs 4+4 address bytes and 2+2
    /// port bytes, which is 12; IPv6 needs 16+16+2+2, which is 36.
    /// </summary>
    private static int GetAddressBlockLength(
        TcpProxyV2AddressFamily addressFamily,
        TcpProxyV2TransportProtocol transportProtocol)
    {
        switch (addressFamily)
        {
            case TcpProxyV2AddressFamily.Unspecified:
                // With an unspecified family, only an unspecified protocol is allowed, and there
                // is no address block.
                return transportProtocol == TcpProxyV2TransportProtocol.Unspecified
                    ? 0
                    : -1;

            case TcpProxyV2AddressFamily.IPv4:
                return transportProtocol is TcpProxyV2TransportProtocol.Stream or TcpProxyV2TransportProtocol.Datagram
                    ? IPv4AddressBlockLength
                    : -1;

            case TcpProxyV2AddressFamily.IPv6:
                return transportProtocol is TcpProxyV2TransportProtocol.Stream or TcpProxyV2TransportProtocol.Datagram
                    ? IPv6AddressBlockLength
                    : -1;

            default:
                return -1;
        }
    }

    /// <summary>
    /// Accepts only 0 and 1; the out value on failure is a placeholder and must not be used.
    /// </summary>
    private static bool TryParseCommand(byte value, out TcpProxyV2Command command)
    {
        if (value <= (byte)TcpProxyV2Command.Proxy)
        {
            command = (TcpProxyV2Command)value;
            return true;
        }

        command = TcpProxyV2Command.Local;
        return false;
    }

    private static bool TryParseAddressFamily(byte value, out TcpProxyV2AddressFamily addressFamily)
    {
        // Values 0 to 3 are accepted here, Unix included; GetAddressBlockLength rejects Unix
        // later.
        if (value <= (byte)TcpProxyV2AddressFamily.Unix)
        {
            addressFamily = (TcpProxyV2AddressFamily)value;
            return true;
        }

        addressFamily = TcpProxyV2AddressFamily.Unspecified;
        return false;
    }

    private static bool TryParseTransportProtocol(byte value, out TcpProxyV2TransportProtocol transportProtocol)
    {
        if (value <= (byte)TcpProxyV2TransportProtocol.Datagram)
        {
            transportProtocol = (TcpProxyV2TransportProtocol)value;
            return true;
        }

        transportProtocol = TcpProxyV2TransportProtocol.Unspecified;
        return false;
    }

    private static bool TryReadSignature(ref SequenceReader<byte> reader)
    {
        ReadOnlySpan<byte> expectedSignature = SignatureBytes;
        // Fast path: when the whole signature is in the current segment, compare in place without
        // copying.
        if (reader.UnreadSpan.Length >= expectedSignature.Length)
        {
            if (!reader.UnreadSpan.StartsWith(expectedSignature))
            {
                return false;
            }

            reader.Advance(expectedSignature.Length);
            return true;
        }

        // The signature spans segments, so it is gathered into a stack buffer; TryCopyTo fails
        // when fewer than 12 bytes remain and does not move the reader.
        Span<byte> signature = stackalloc byte[SignatureLength];
        if (!reader.TryCopyTo(signature) || !signature.SequenceEqual(expectedSignature))
        {
            return false;
        }

        // TryCopyTo does not advance, so the reader is moved past the signature here, and only
        // after it matched.
        reader.Advance(expectedSignature.Length);
        return true;
    }

    /// <summary>
    /// The length must be 4 or 16; the IPAddress constructor treats those as IPv4 and IPv6. The
    /// reader moves only once the bytes are all there.
    /// </summary>
    private static bool TryReadIPAddress(ref SequenceReader<byte> reader, int length, out IPAddress? ipAddress)
    {
        Span<byte> buffer = stackalloc byte[length];
        if (!reader.TryCopyTo(buffer))
        {
            ipAddress = null;
            return false;
        }

        reader.Advance(length);
        ipAddress = new IPAddress(buffer);
        return true;
    }

    private static bool TryReadUInt16BigEndian(ref SequenceReader<byte> reader, out ushort value)
    {
        // The value is read signed and then reinterpreted, so 0xFFFF gives 65535, not -1.
        if (!reader.TryReadBigEndian(out short rawValue))
        {
            value = 0;
            return false;
        }

        value = (ushort)rawValue;
        return true;
    }

    private static bool TryValidateCrc32C(
            ReadOnlySequence<byte> data,
            ushort length,
            int addressBlockLength,
            ReadOnlySpan<byte> tlvData)
    {
        int? crc32CValueOffset;
        uint? expectedCrc32C;
        if (!TryGetCrc32CInfo(tlvData, out crc32CValueOffset, out expectedCrc32C))
        {
            return false;
        }

        // No CRC32C TLV was found, so there is nothing to check and the header passes.
        if (!crc32CValueOffset.HasValue || !expectedCrc32C.HasValue)
        {
            return true;
        }

        // The checksum covers the fixed 16 bytes plus Length, that is, the address block and the
        // TLV block, and nothing after them.
        int headerLength = FixedHeaderLength + length;
        byte[]? rentedBuffer = null;
        // Headers up to 1024 bytes go on the stack; larger ones rent from the shared pool. Length
        // is a ushort, so the header is at most 16 + 65535 bytes.
        Span<byte> packetCopy = headerLength <= MaxStackAllocation
            ? stackalloc byte[headerLength]
            : rentedBuffer = ArrayPool<byte>.Shared.Rent(headerLength);

        // A rented array can be longer than asked for, and hashing the spare tail would change the
        // checksum, so the span is cut back to the exact header length.
        if (packetCopy.Length > headerLength)
        {
            packetCopy = packetCopy.Slice(0, headerLength);
        }

        try
        {
            // The caller must pass a sequence holding at least the full header; a shorter one
            // makes Slice throw instead of returning false.
            data.Slice(0, headerLength).CopyTo(packetCopy);
            // The value offset is relative to the TLV block, so the fixed header and address block
            // lengths are added to find it in the whole header. Example: IPv4 with the CRC TLV
            // first gives 16 + 12 + 3 = 31.
            int crc32CArrayValueOffset = FixedHeaderLength + addressBlockLength + crc32CValueOffset.Value;
            Span<byte> crc32CArrayValue = packetCopy.Slice(crc32CArrayValueOffset, 4);
            // The checksum is computed over the header with its own four value bytes zeroed, so
            // they must be cleared in the copy before hashing; the caller's sequence is left
            // untouched.
            crc32CArrayValue.Clear();
            return ComputeCrc32C(packetCopy) == expectedCrc32C.Value;
        }
        finally
        {
            if (rentedBuffer is not null)
            {
                ArrayPool<byte>.Shared.Return(rentedBuffer);
            }
        }
    }

    private static bool TryGetCrc32CInfo(
        ReadOnlySpan<byte> tlvData,
        out int? crc32CValueOffset,
        out uint? expectedCrc32C)
    {
        crc32CValueOffset = null;
        expectedCrc32C = null;

        // An empty TLV block is valid and carries no checksum.
        if (tlvData.Length == 0)
        {
            return true;
        }

        int offset = 0;
        while (offset < tlvData.Length)
        {
            // Each TLV needs at least three bytes, one for the type and two for the length; fewer
            // left over means a truncated entry and the block is rejected.
            if (tlvData.Length - offset < 3)
            {
                return false;
            }

            byte type = tlvData[offset++];
            ushort length = BinaryPrimitives.ReadUInt16BigEndian(tlvData.Slice(offset, 2));
            offset += 2;

            // A length running past the end of the block is rejected before any value is read, so
            // the reads below stay in range.
            if (tlvData.Length - offset < length)
            {
                return false;
            }

            if (type == (byte)TcpProxyV2TlvType.Crc32C)
            {
                // A second CRC32C TLV, or one whose value is not exactly four bytes, fails the
                // header, so only one offset and one expected value can be recorded.
                if (crc32CValueOffset.HasValue || length != 4)
                {
                    return false;
                }

                crc32CValueOffset = offset;
                // The expected checksum is stored big-endian on the wire, while ComputeCrc32C
                // returns a plain integer, so the two compare as numbers.
                expectedCrc32C = BinaryPrimitives.ReadUInt32BigEndian(tlvData.Slice(offset, 4));
            }

            offset += length;
        }

        return true;
    }

    /// <summary>
    /// Walks the block twice: the first pass checks every entry fits and counts them so the result
    /// array is sized exactly; the second builds the entries. Values are slices of tlvData, not
    /// copies, so that array must not be changed afterwards.
    /// </summary>
    private static bool TryParseTlvs(byte[] tlvData, out TcpProxyV2TlvInfo[] tlvs)
    {
        tlvs = Array.Empty<TcpProxyV2TlvInfo>();
        if (tlvData.Length == 0)
        {
            return true;
        }

        // First pass: count TLVs
        int count = 0;
        int offset = 0;
        while (offset < tlvData.Length)
        {
            if (tlvData.Length - offset < 3)
            {
                return false;
            }

            offset++; // type
            ushort length = BinaryPrimitives.ReadUInt16BigEndian(
                tlvData.AsSpan(offset, 2));
            offset += 2;

            if (tlvData.Length - offset < length)
            {
                return false;
            }

            offset += length;
            count++;
        }

        // Second pass: parse TLVs
        var result = new TcpProxyV2TlvInfo[count];
        offset = 0;
        // Bounds were proven in the first pass, so this pass reads without checks.
        for (int i = 0; i < count; i++)
        {
            byte type = tlvData[offset++];
            ushort length = BinaryPrimitives.ReadUInt16BigEndian(
                tlvData.AsSpan(offset, 2));
            offset += 2;

            var value = tlvData.AsMemory(offset, length);
            offset += length;

            // One bad known TLV, such as a short SSL TLV or a CRC32C not four bytes long, fails
            // the whole block.
            if (!TryParseTlv(type, length, value, out var tlv))
            {
                return false;
            }

            result[i] = tlv;
        }

        tlvs = result;
        return true;
    }

    private static bool TryParseTlv(byte type, ushort length, ReadOnlyMemory<byte> value, out TcpProxyV2TlvInfo tlv)
    {
        TcpProxyV2TlvType? knownType = GetKnownTlvType(type);
        ReadOnlySpan<byte> valueSpan = value.Span;

        if (knownType is not null)
        {
            switch (knownType.Value)
            {
                case TcpProxyV2TlvType.Alpn:
                case TcpProxyV2TlvType.Authority:
                case TcpProxyV2TlvType.Netns:
                    tlv = TcpProxyV2TlvInfo.Create(type, knownType, length, value, asciiValue: GetAsciiString(valueSpan));
                    return true;

                case TcpProxyV2TlvType.Crc32C:
                    if (valueSpan.Length != 4)
                    {
                        tlv = default;
                        return false;
                    }

                    tlv = TcpProxyV2TlvInfo.Create(
                        type,
                        knownType,
                        length,
                        value,
                        crc32CValue: BinaryPrimitives.ReadUInt32BigEndian(valueSpan));
                    return true;

                case TcpProxyV2TlvType.Ssl:
                    if (!TryParseSslInfo(value, out var sslInfo))
                    {
                        tlv = default;
                        return false;
                    }

                    tlv = TcpProxyV2TlvInfo.Create(type, knownType, length, value, sslInfo: sslInfo);
                    return true;
            }
        }

        // Unknown types, and known ones with no special parsing such as Noop and UniqueId, keep
        // only their raw value.
        tlv = TcpProxyV2TlvInfo.Create(type, knownType, length, value);
        return true;
    }

    private static bool TryParseSslInfo(
            ReadOnlyMemory<byte> value,
            out TcpProxyV2SslInfo sslInfo)
    {
        sslInfo = default;

        ReadOnlySpan<byte> valueSpan = value.Span;
        // The SSL value starts with one flags byte and a four-byte big-endian verify field;
        // anything under five bytes cannot hold them.
        if (valueSpan.Length < 5)
        {
            return false;
        }

        // The flag byte is cast as is, so bits outside the defined flags are kept, not rejected.
        var clientFlags = (TcpProxyV2SslClientFlags)valueSpan[0];
        uint verify = BinaryPrimitives.ReadUInt32BigEndian(valueSpan.Slice(1, 4));

        if (!TryParseSslSubTlvs(
            value.Slice(5),
            out var subTlvs,
            out var version,
            out var commonName,
            out var cipher,
            out var signatureAlgorithm,
            out var keyAlgorithm))
        {
            return false;
        }

        sslInfo = TcpProxyV2SslInfo.Create(
            clientFlags,
            verify,
            subTlvs,
            version,
            commonName,
            cipher,
            signatureAlgorithm,
            keyAlgorithm);
        return true;
    }

    /// <summary>
    /// Uses the same two-pass count-then-build walk as the top-level TLVs. If a known sub-type
    /// repeats, the last one wins for the named output, while every entry stays in the array.
    /// </summary>
    private static bool TryParseSslSubTlvs(
        ReadOnlyMemory<byte> data,
        out TcpProxyV2SslSubTlvInfo[] tlvs,
        out string? version,
        out string? commonName,
        out string? cipher,
        out string? signatureAlgorithm,
        out string? keyAlgorithm)
    {
        version = null;
        commonName = null;
        cipher = null;
        signatureAlgorithm = null;
        keyAlgorithm = null;

        if (data.Length == 0)
        {
            tlvs = Array.Empty<TcpProxyV2SslSubTlvInfo>();
            return true;
        }

        int count = 0;
        int offset = 0;
        var dataSpan = data.Span;
        while (offset < dataSpan.Length)
        {
            if (dataSpan.Length - offset < 3)
            {
                tlvs = Array.Empty<TcpProxyV2SslSubTlvInfo>();
                return false;
            }

            offset++;
            ushort length = BinaryPrimitives.ReadUInt16BigEndian(dataSpan.Slice(offset, 2));
            offset += 2;

            if (dataSpan.Length - offset < length)
            {
                tlvs = Array.Empty<TcpProxyV2SslSubTlvInfo>();
                return false;
            }

            offset += length;
            count++;
        }

        var result = new TcpProxyV2SslSubTlvInfo[count];
        offset = 0;
        for (int i = 0; i < count; i++)
        {
            byte type = dataSpan[offset++];
            ushort length = BinaryPrimitives.ReadUInt16BigEndian(dataSpan.Slice(offset, 2));
            offset += 2;

            var value = data.Slice(offset, length);
            offset += length;

            var knownType = GetKnownSslSubTlvType(type);
            // Only known sub-types are decoded as ASCII; unknown ones keep their raw bytes and a
            // null text value.
            string? asciiValue = knownType is not null ? GetAsciiString(value.Span) : null;

            if (knownType is not null)
            {
                switch (knownType.Value)
                {
                    case TcpProxyV2SslSubTlvType.Version:
                        version = asciiValue;
                        break;
                    case TcpProxyV2SslSubTlvType.CommonName:
                        commonName = asciiValue;
                        break;
                    case TcpProxyV2SslSubTlvType.Cipher:
                        cipher = asciiValue;
                        break;
                    case TcpProxyV2SslSubTlvType.SignatureAlgorithm:
                        signatureAlgorithm = asciiValue;
                        break;
                    case TcpProxyV2SslSubTlvType.KeyAlgorithm:
                        keyAlgorithm = asciiValue;
                        break;
                }
            }

            result[i] = TcpProxyV2SslSubTlvInfo.Create(
                type,
                knownType,
                length,
                value,
                asciiValue);
        }

        tlvs = result;
        return true;
    }

    private static TcpProxyV2TlvType? GetKnownTlvType(byte type)
    {
        switch (type)
        {
            case (byte)TcpProxyV2TlvType.Alpn:
                return TcpProxyV2TlvType.Alpn;
            case (byte)TcpProxyV2TlvType.Authority:
                return TcpProxyV2TlvType.Authority;
            case (byte)TcpProxyV2TlvType.Crc32C:
                return TcpProxyV2TlvType.Crc32C;
            case (byte)TcpProxyV2TlvType.Noop:
                return TcpProxyV2TlvType.Noop;
            case (byte)TcpProxyV2TlvType.UniqueId:
                return TcpProxyV2TlvType.UniqueId;
            case (byte)TcpProxyV2TlvType.Ssl:
                return TcpProxyV2TlvType.Ssl;
            case (byte)TcpProxyV2TlvType.Netns:
                return TcpProxyV2TlvType.Netns;
            default:
                return null;
        }
    }

    private static TcpProxyV2SslSubTlvType? GetKnownSslSubTlvType(byte type)
    {
        switch (type)
        {
            case (byte)TcpProxyV2SslSubTlvType.Version:
                return TcpProxyV2SslSubTlvType.Version;
            case (byte)TcpProxyV2SslSubTlvType.CommonName:
                return TcpProxyV2SslSubTlvType.CommonName;
            case (byte)TcpProxyV2SslSubTlvType.Cipher:
                return TcpProxyV2SslSubTlvType.Cipher;
            case (byte)TcpProxyV2SslSubTlvType.SignatureAlgorithm:
                return TcpProxyV2SslSubTlvType.SignatureAlgorithm;
            case (byte)TcpProxyV2SslSubTlvType.KeyAlgorithm:
                return TcpProxyV2SslSubTlvType.KeyAlgorithm;
            default:
                return null;
        }
    }

    /// <summary>
    /// Encoding.ASCII turns bytes above 0x7F into '?', so non-ASCII input is not rejected, only
    /// altered.
    /// </summary>
    private static string GetAsciiString(ReadOnlySpan<byte> value)
    {
        return Encoding.ASCII.GetString(value);
    }

    /// <summary>
    /// Computes the CRC32C checksum according to the PROXY protocol v2 specification.
    /// Uses hardware-accelerated Crc32C instructions for maximum performance.
    /// </summary>
    /// <param name="data">The data to compute the checksum for.</param>
    /// <returns>The CRC32C checksum.</returns>
    private static uint ComputeCrc32C(ReadOnlySpan<byte> data)
    {
        // The register starts at all ones and the result is inverted at the end, the usual CRC32C
        // framing; leaving out either step gives a different checksum.
        const uint seed = 0xFFFFFFFF;
        uint crc = seed;

        // Process 8-byte chunks using hardware-accelerated Crc32C instruction
        while (data.Length >= 8)
        {
            // Little-endian reads put the bytes into the instruction in stream order, so chunk
            // sizes can change without changing the result. For example, 11 remaining bytes are
            // taken as 8, then 2, then 1.
            ulong chunk = BinaryPrimitives.ReadUInt64LittleEndian(data);
            crc = BitOperations.Crc32C(crc, chunk);
            data = data.Slice(8);
        }

        // Process remaining bytes
        if (data.Length >= 4)
        {
            uint chunk32 = BinaryPrimitives.ReadUInt32LittleEndian(data);
            crc = BitOperations.Crc32C(crc, chunk32);
            data = data.Slice(4);
        }

        if (data.Length >= 2)
        {
            ushort chunk16 = BinaryPrimitives.ReadUInt16LittleEndian(data);
            crc = BitOperations.Crc32C(crc, chunk16);
            data = data.Slice(2);
        }

        if (data.Length >= 1)
        {
            crc = BitOperations.Crc32C(crc, data[0]);
        }

        return ~crc;
    }
}
