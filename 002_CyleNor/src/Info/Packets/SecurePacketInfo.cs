/*
 * Builds and parses the secure wrapper around a serialized PacketInfo: a header with the
 * installation id, a 16-byte IV, the payload and a trailing 32-byte HMAC-SHA256 signature. On the
 * send side, TryCreateFrom(keyInfo, packetInfo) picks a protocol version from the key. One of four
 * builders then writes the header, AES-encrypts the payload (or, from version 9, leaves it plain
 * behind an all-zero IV when ExpandToSize is set) and signs every byte written so far. On the
 * receive side, the byte-level TryCreate overloads only slice the buffer into IV, Packet and
 * Signature segments that point into the caller's array. TryGetPacket must then be called with the
 * key to verify the signature, decrypt Packet and parse the inner packet. TrySplit decides whether
 * a built packet has to be fragmented, and all Aes and HMAC work borrows instances from two shared
 * static pools.
 */
using CyleNor.Extensions;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;

namespace CyleNor.Info.Packets
{
    //  V8 Secure Packet Layout
    //  Index   Length  Section
    //    0       8     Version
    //    8      16     InstallationId
    //   24      xx     Packet
    //   xx      16     IV
    //   xx      32     Signature

    public class SecurePacketInfo : WrapPacketInfo
    {
        /// <summary>
        /// Shared by every instance and thread, borrowed through UseResource and capped at 10
        /// instances by the static constructor. Key and IV are passed to
        /// CreateEncryptor/CreateDecryptor on each use, so the packet key is never stored on a
        /// pooled instance.
        /// </summary>
        static ResourcePool<Aes>
            _aesPool;
        /// <summary>
        /// A pooled HMAC instance keeps whatever Key its last borrower set, which is why every use
        /// below assigns Key before hashing.
        /// </summary>
        static ResourcePool<HMACSHA256>
            _hmacSha256Pool;


        /// <summary>
        /// After a successful TryGetPacket this is replaced by a plaintext segment over a new
        /// buffer. For version 9 and later packets with a blank IV it was never encrypted.
        /// </summary>
        public ArraySegment<byte> Packet;    //  Note that this is encrypted!
        public ArraySegment<byte> IV;
        /// <summary>
        /// Always the last 32 bytes of the wire data; verification hashes everything before it.
        /// </summary>
        public ArraySegment<byte> Signature;

        /// <summary>
        /// Set only by the send-side builders; instances made from received bytes leave it null,
        /// and TrySplit reads its SendFlags.
        /// </summary>
        public PacketInfo FromPacket;


        /// <summary>
        /// All-zero IV written by the ExpandToSize path of versions 9–11; TryGetPacket9toLatest
        /// treats an IV equal to this as a sign that the payload is plaintext.
        /// </summary>
        static readonly byte[] BlankIV = new byte[16];

        static SecurePacketInfo()
        {
            _aesPool = new ResourcePool<Aes>(
                TimeSpan.FromMinutes(2),
                Aes.Create);
            _aesPool.MaximumResourceCount = 10;

            _hmacSha256Pool = new ResourcePool<HMACSHA256>(
                TimeSpan.FromMinutes(2),
                () => new HMACSHA256());
            _hmacSha256Pool.MaximumResourceCount = 10;
        }

        /// <summary>
        /// Both constructors hand the raw wire bytes to the base with the Secure wrapper type. They
        /// are private, so instances come only from the TryCreate overloads.
        /// </summary>
        private SecurePacketInfo(
            byte[] data)
            : base(
                  WrapPackets.Secure,
                  data)
        {
        }
        private SecurePacketInfo(
            ArraySegment<byte> data)
            : base(
                WrapPackets.Secure,
                data)
        {
        }

        /// <summary>
        /// Reads the first 8 bytes as a UInt64 in machine byte order and hands the whole segment to
        /// the version 8 or 9 parser, which re-reads and re-checks the version itself. Fewer than 8
        /// bytes, a value above uint.MaxValue or any other version returns false.
        /// </summary>
        public static bool TryCreate8to9From(
            ArraySegment<byte> data,
            out SecurePacketInfo? packet)
        {
            packet = null;

            if (data.Count < 8)
            {
                packet = null;
                return false;
            }

            var pkt = new SecurePacketInfo(data);

            var v = BitConverter.ToUInt64(data.Array, data.Offset);
            if (v > uint.MaxValue)
                return false;
            pkt.Version = (uint)v;

            switch (pkt.Version)
            {
                case 8:
                    return TryCreate8From(
                        data,
                        out packet);
                case 9:
                    return TryCreate9From(
                        data,
                        out packet);
                default:
                    return false;
            }
        }
        /// <summary>
        /// For versions 10 and 11 the caller has already consumed the header, and index is the
        /// offset inside data where the IV starts. The instance is still constructed over all of
        /// data, so the signature check also covers the header bytes before index.
        /// </summary>
        public static bool TryCreateFrom(
            uint version,
            ArraySegment<byte> data,
            int index,
            out SecurePacketInfo? packet)
        {
            switch (version)
            {
                case 10:
                case 11:
                    return TryCreate10or11From(
                        data,
                        index,
                        out packet);
                default:
                    packet = null;
                    return false;
            }
        }


        private static bool TryCreate8From(
            ArraySegment<byte> data,
            out SecurePacketInfo? packet)
        {
            packet = null;

            // 72 = 8 version + 16 installation id + 16 IV + 32 signature, so an empty payload is
            // the smallest accepted; anything shorter would give Packet a negative count.
            if (data.Count < 72)
            {
                packet = null;
                return false;
            }

            var pkt = new SecurePacketInfo(data);

            var index = 0;

            var v = BitConverter.ToUInt64(data.Array, data.Offset);
            if (v > uint.MaxValue)
                return false;
            pkt.Version = (uint)v;
            index += 8;

            if (pkt.Version != 8)
                return false;

            // Copied into its own array for the Guid constructor; the bytes are in
            // Guid.ToByteArray order, which is what the version 8 and 9 builders write.
            var installationIdBytes = new byte[16];
            Buffer.BlockCopy(data.Array, (index + data.Offset), installationIdBytes, 0, 16);
            pkt.InstallationId = new Guid(installationIdBytes);
            index += 16;

            var signatureSize = 32;
            var ivSize = 16;

            // Version 8 puts the payload before the IV, so its length is what remains after the
            // 24-byte header and the 48-byte IV+signature tail. Example: Count 100 gives Packet at
            // 24 for 28 bytes, IV at 52 and Signature at 68.
            pkt.Packet = new ArraySegment<byte>(
                data.Array,
                index + data.Offset,
                data.Count - index - (signatureSize + ivSize));


            pkt.IV = new ArraySegment<byte>(
                data.Array,
                data.Count - (signatureSize + ivSize) + data.Offset,
                ivSize);

            pkt.Signature = new ArraySegment<byte>(
                data.Array,
                data.Count - (signatureSize) + data.Offset,
                signatureSize);
            packet = pkt;
            return true;
        }
        /// <summary>
        /// Same checks as the version 8 parser, but version 9 places the IV directly after the
        /// header and before the payload.
        /// </summary>
        private static bool TryCreate9From(
            ArraySegment<byte> data,
            out SecurePacketInfo? packet)
        {
            packet = null;

            if (data.Count < 72)
            {
                packet = null;
                return false;
            }

            var pkt = new SecurePacketInfo(data);

            var index = 0;

            var v = BitConverter.ToUInt64(data.Array, data.Offset);
            if (v > uint.MaxValue)
                return false;
            pkt.Version = (uint)v;
            index += 8;

            if (pkt.Version != 9)
                return false;

            var installationIdBytes = new byte[16];
            Buffer.BlockCopy(data.Array, (index + data.Offset), installationIdBytes, 0, 16);
            pkt.InstallationId = new Guid(installationIdBytes);
            index += 16;

            var signatureSize = 32;
            var ivSize = 16;

            // Example: Count 100 gives IV at 24, Packet at 40 for 28 bytes (100 − 40 − 32) and
            // Signature at 68.
            var packetOffset = index + ivSize;
            var packetSize = data.Count - packetOffset - signatureSize;

            pkt.IV = new ArraySegment<byte>(
                data.Array,
                index + data.Offset,
                ivSize);
            index += ivSize;

            pkt.Packet = new ArraySegment<byte>(
                data.Array,
                index + data.Offset,
                packetSize);
            index += packetSize;

            pkt.Signature = new ArraySegment<byte>(
                data.Array,
                index + data.Offset,
                signatureSize);
            index += signatureSize;

            packet = pkt;
            return true;
        }
        /// <summary>
        /// Needs at least 48 bytes (IV plus signature) after index, and the payload takes
        /// everything between the IV and the last 32 bytes. Example: Count 90 with index 10 gives
        /// IV at 10, Packet at 26 for 32 bytes and Signature at 58.
        /// </summary>
        private static bool TryCreate10or11From(
            ArraySegment<byte> data,
            int index,
            out SecurePacketInfo? packet)
        {
            packet = null;

            if ((data.Count - index) < 48)
            {
                packet = null;
                return false;
            }

            var pkt = new SecurePacketInfo(data);


            var signatureSize = 32;
            var ivSize = 16;

            pkt.IV = new ArraySegment<byte>(
                data.Array,
                index + data.Offset,
                ivSize);
            index += ivSize;

            var packetSize = data.Count - index - signatureSize;

            pkt.Packet = new ArraySegment<byte>(
                data.Array,
                index + data.Offset,
                packetSize);
            index += packetSize;

            pkt.Signature = new ArraySegment<byte>(
                data.Array,
                index + data.Offset,
                signatureSize);
            index += signatureSize;

            packet = pkt;
            return true;
        }

        /// <summary>
        /// Send-side entry point. It refuses keys without an installation id or either token, then
        /// picks the format from the key's ProtocolVersion, falling back to LatestVersion when none
        /// is set.
        /// </summary>
        public static bool TryCreateFrom(
            PacketKeyInfo? keyInfo,
            PacketInfo packetInfo,
            out SecurePacketInfo? securePacketInfo)
        {
            securePacketInfo = null;
            if ((keyInfo!.InstallationId == Guid.Empty) ||
                (keyInfo.AccessToken == null) ||
                (keyInfo.RefreshToken == null))
                return false;

            ulong? protocolVersion;
            // Locks keyInfo itself, so this read is serialized against any other code that locks
            // the same object.
            lock (keyInfo)
            {
                protocolVersion = keyInfo.ProtocolVersion
                    ?? WrapPacketInfo.LatestVersion;
            }
            // Versions 8–11 map to cases 0–3. Any version above 11, and in an unchecked context
            // any below 8 (the unsigned subtraction wraps to a huge value), reaches default and
            // returns false.
            switch (protocolVersion - 8)
            {
                case 0:
                    return TryCreate8From(
                        keyInfo,
                        packetInfo,
                        out securePacketInfo);
                case 1:
                    return TryCreate9From(
                        keyInfo,
                        packetInfo,
                        out securePacketInfo);
                case 2:
                    return TryCreate10From(
                        keyInfo,
                        packetInfo,
                        out securePacketInfo);
                case 3:
                    return TryCreate11From(
                        keyInfo,
                        packetInfo,
                        out securePacketInfo);
                default:
                    return false;
            }
        }
        /// <summary>
        /// Wire order is version (8 bytes), installation id, ciphertext, IV, then the HMAC over all
        /// of those.
        /// </summary>
        private static bool TryCreate8From(
            PacketKeyInfo? keyInfo,
            PacketInfo packetInfo,
            out SecurePacketInfo? securePacketInfo)
        {
            securePacketInfo = null;
            if ((keyInfo!.InstallationId == Guid.Empty) ||
                (keyInfo.AccessToken == null) ||
                (keyInfo.RefreshToken == null))
                return false;

            var ms = new System.IO.MemoryStream();

            ms.Write(BitConverter.GetBytes((ulong)8));

            ms.Write(keyInfo.InstallationId.ToByteArray());

            // The inner packet is serialized with the same key info; these plaintext bytes are
            // what gets encrypted.
            var packetData = new ArraySegment<byte>(packetInfo.ToBytes(keyInfo));

            // The HMAC key is the UTF-8 refresh token followed by the UTF-8 access token. The
            // receiving methods build the same concatenation in the same order, and any difference
            // makes verification fail.
            var hmacKey = Encoding.UTF8.GetBytes(keyInfo.RefreshToken).Concat(
                Encoding.UTF8.GetBytes(keyInfo.AccessToken)).ToArray();

            var iv = new byte[16];

            // Version 8 has no plaintext form (TryGetPacket8 always decrypts), so ExpandToSize
            // throws here instead of returning false.
            if (packetInfo.SendFlags.HasFlag(PacketInfo.PacketSendFlags.ExpandToSize))
                throw new NotSupportedException("Secure packet V8 does not support PacketSendFlags.ExpandToSize.");
            _aesPool.UseResource(aes256 =>
            {
                // A fresh random IV for each packet, read back from the pooled instance's IV
                // property.
                aes256.GenerateIV();
                iv = aes256.IV;

                // The AES-256 key is the first 32 bytes of the base64-decoded refresh token.
                // Convert throws on a token that is not base64, and BlockCopy throws if it decodes
                // to fewer than 32 bytes; neither is caught on this send path.
                var key = Convert.FromBase64String(keyInfo.RefreshToken);
                var keyBytes = new byte[32];
                Buffer.BlockCopy(key, 0, keyBytes, 0, 32);

                using (var encryptor = aes256.CreateEncryptor(keyBytes, iv))
                using (MemoryStream ms1 = new MemoryStream())
                using (CryptoStream cryptoStream = new CryptoStream(ms1, encryptor, CryptoStreamMode.Write))
                {
                    cryptoStream.Write(
                       packetData.Array!,
                       packetData.Offset,
                       packetData.Count);
                    // FlushFinalBlock writes the padded last block; without it the ciphertext
                    // would be cut short. With the default PKCS7 padding a 100-byte payload
                    // becomes 112 bytes.
                    cryptoStream.FlushFinalBlock();

                    // GetBuffer can be longer than the written data, so only Length bytes are
                    // appended.
                    ms.Write(ms1.GetBuffer(), 0, (int)ms1.Length);

                    // The result's Packet holds the ciphertext, backed by the array taken from ms1
                    // before it is disposed.
                    packetData = new ArraySegment<byte>(
                        ms1.GetBuffer(),
                        0,
                        (int)ms1.Length);
                }

                ms.Write(iv);
            });



            SecurePacketInfo? securePacketInfoOut = null;
            _hmacSha256Pool.UseResource(sha256 =>
            {
                sha256.Key = hmacKey;

                // ToArray snapshots everything written so far (header, ciphertext, IV), so the
                // hash never covers itself. Appending it makes it the last 32 bytes, which
                // TryGetPacket leaves out when it recomputes the hash.
                var hash = sha256.ComputeHash(ms.ToArray(), 0, (int)ms.Length);

                ms.Write(hash);

                // The wire bytes given to the constructor include the signature. The segment
                // fields set here point into separate arrays (ciphertext buffer, iv, hash), not
                // into those wire bytes.
                securePacketInfoOut = new SecurePacketInfo(
                        ms.ToArray())
                {
                    Version = 8,

                    PacketType = WrapPackets.Secure,

                    InstallationId = keyInfo!.InstallationId,

                    Packet = packetData,
                    IV = new ArraySegment<byte>(iv),

                    Signature = new ArraySegment<byte>(hash),

                    FromPacket = packetInfo
                };
            });
            securePacketInfo = securePacketInfoOut;
            return true;
        }
        /// <summary>
        /// Version 9 layout is version (8 bytes), installation id, IV, payload, HMAC. Unlike
        /// version 8 it supports ExpandToSize by sending the serialized payload unencrypted behind
        /// an all-zero IV.
        /// </summary>
        private static bool TryCreate9From(
            PacketKeyInfo? keyInfo,
            PacketInfo packetInfo,
            out SecurePacketInfo? securePacketInfo)
        {
            securePacketInfo = null;
            if ((keyInfo!.InstallationId == Guid.Empty) ||
                (keyInfo.AccessToken == null) ||
                (keyInfo.RefreshToken == null))
                return false;

            var ms = new System.IO.MemoryStream();

            ms.Write(BitConverter.GetBytes((ulong)9));

            ms.Write(keyInfo.InstallationId.ToByteArray());

            var packetData = new ArraySegment<byte>(packetInfo.ToBytes(keyInfo));

            var hmacKey = Encoding.UTF8.GetBytes(keyInfo.RefreshToken).Concat(
                Encoding.UTF8.GetBytes(keyInfo.AccessToken)).ToArray();

            var iv = new byte[16];

            if (packetInfo.SendFlags.HasFlag(PacketInfo.PacketSendFlags.ExpandToSize))
            {
                ms.Write(iv);

                ms.Write(
                   packetData.Array!,
                   packetData.Offset,
                   packetData.Count);

                // Pads with zeros so the final packet, counting the 32-byte signature added later,
                // reaches SendExpandSize. Example: 24 header + 16 IV + 100 payload = 140; with
                // SendExpandSize 500, 140 + 32 < 500, so 328 zeros are added and the signed packet
                // is 500 bytes. A packet already that large gets no padding.
                if (ms.Length + 32 < packetInfo.SendExpandSize)
                    ms.Write(new byte[packetInfo.SendExpandSize - (ms.Length + 32)]);
            }
            else
                _aesPool.UseResource(aes256 =>
                {
                    aes256.GenerateIV();
                    iv = aes256.IV;

                    // Here the IV is written before the ciphertext, the reverse of version 8.
                    ms.Write(iv);

                    var key = Convert.FromBase64String(keyInfo.RefreshToken);
                    var keyBytes = new byte[32];
                    Buffer.BlockCopy(key, 0, keyBytes, 0, 32);

                    using (var encryptor = aes256.CreateEncryptor(keyBytes, iv))
                    using (var ms1 = new MemoryStream())
                    using (var cryptoStream = new CryptoStream(ms1, encryptor, CryptoStreamMode.Write))
                    {
                        cryptoStream.Write(
                           packetData.Array!,
                           packetData.Offset,
                           packetData.Count);
                        cryptoStream.FlushFinalBlock();

                        ms.Write(ms1.GetBuffer(), 0, (int)ms1.Length);

                        packetData = new ArraySegment<byte>(
                            ms1.GetBuffer(),
                            0,
                            (int)ms1.Length);
                    }
                });

            SecurePacketInfo? securePacketInfoOut = null;
            _hmacSha256Pool.UseResource(sha256 =>
            {
                sha256.Key = hmacKey;

                var hash = sha256.ComputeHash(ms.ToArray(), 0, (int)ms.Length);

                ms.Write(hash);

                securePacketInfoOut = new SecurePacketInfo(
                        ms.ToArray())
                {
                    Version = 9,

                    PacketType = WrapPackets.Secure,

                    InstallationId = keyInfo!.InstallationId,

                    Packet = packetData,
                    IV = new ArraySegment<byte>(iv),

                    Signature = new ArraySegment<byte>(hash),

                    FromPacket = packetInfo
                };
            });

            securePacketInfo = securePacketInfoOut;
            return true;
        }
        /// <summary>
        /// Same as version 9 except for the header, which is a 4-byte version, one wrapper-type
        /// byte and then the installation id written through WriteGuid.
        /// </summary>
        private static bool TryCreate10From(
            PacketKeyInfo? keyInfo,
            PacketInfo packetInfo,
            out SecurePacketInfo? securePacketInfo)
        {
            securePacketInfo = null;
            if ((keyInfo!.InstallationId == Guid.Empty) ||
                (keyInfo.AccessToken == null) ||
                (keyInfo.RefreshToken == null))
                return false;

            var ms = new System.IO.MemoryStream();

            ms.Write(BitConverter.GetBytes((uint)10));
            ms.WriteByte((byte)WrapPackets.Secure);

            ms.WriteGuid(keyInfo.InstallationId);

            var packetData = new ArraySegment<byte>(packetInfo.ToBytes(keyInfo));

            var hmacKey = Encoding.UTF8.GetBytes(keyInfo.RefreshToken).Concat(
                Encoding.UTF8.GetBytes(keyInfo.AccessToken)).ToArray();

            var iv = new byte[16];

            if (packetInfo.SendFlags.HasFlag(PacketInfo.PacketSendFlags.ExpandToSize))
            {
                ms.Write(iv);

                ms.Write(
                   packetData.Array!,
                   packetData.Offset,
                   packetData.Count);

                if (ms.Length + 32 < packetInfo.SendExpandSize)
                    ms.Write(new byte[packetInfo.SendExpandSize - (ms.Length + 32)]);
            }
            else
                _aesPool.UseResource(aes256 =>
                {
                    aes256.GenerateIV();
                    iv = aes256.IV;

                    ms.Write(iv);

                    var key = Convert.FromBase64String(keyInfo.RefreshToken);
                    var keyBytes = new byte[32];
                    Buffer.BlockCopy(key, 0, keyBytes, 0, 32);

                    using (var encryptor = aes256.CreateEncryptor(keyBytes, iv))
                    using (var ms1 = new MemoryStream())
                    using (var cryptoStream = new CryptoStream(ms1, encryptor, CryptoStreamMode.Write))
                    {
                        cryptoStream.Write(
                           packetData.Array!,
                           packetData.Offset,
                           packetData.Count);
                        cryptoStream.FlushFinalBlock();

                        ms.Write(ms1.GetBuffer(), 0, (int)ms1.Length);

                        packetData = new ArraySegment<byte>(
                            ms1.GetBuffer(),
                            0,
                            (int)ms1.Length);
                    }
                });

            SecurePacketInfo? securePacketInfoOut = null;
            _hmacSha256Pool.UseResource(sha256 =>
            {
                sha256.Key = hmacKey;

                var hash = sha256.ComputeHash(ms.ToArray(), 0, (int)ms.Length);

                ms.Write(hash);

                securePacketInfoOut = new SecurePacketInfo(
                        ms.ToArray())
                {
                    Version = 10,

                    PacketType = WrapPackets.Secure,

                    InstallationId = keyInfo!.InstallationId,

                    Packet = packetData,
                    IV = new ArraySegment<byte>(iv),

                    Signature = new ArraySegment<byte>(hash),

                    FromPacket = packetInfo
                };
            });

            securePacketInfo = securePacketInfoOut;
            return true;
        }

        /// <summary>
        /// Same body as version 10, but the header is produced by WriteTo from the Secure type and
        /// the installation id.
        /// </summary>
        private static bool TryCreate11From(
            PacketKeyInfo? keyInfo,
            PacketInfo packetInfo,
            out SecurePacketInfo? securePacketInfo)
        {
            securePacketInfo = null;
            if ((keyInfo!.InstallationId == Guid.Empty) ||
                (keyInfo.AccessToken == null) ||
                (keyInfo.RefreshToken == null))
                return false;

            var ms = new System.IO.MemoryStream();

            WriteTo(
                WrapPackets.Secure,
                keyInfo.InstallationId,
                ms);

            var packetData = new ArraySegment<byte>(packetInfo.ToBytes(keyInfo));

            var hmacKey = Encoding.UTF8.GetBytes(keyInfo.RefreshToken).Concat(
                Encoding.UTF8.GetBytes(keyInfo.AccessToken)).ToArray();

            var iv = new byte[16];

            if (packetInfo.SendFlags.HasFlag(PacketInfo.PacketSendFlags.ExpandToSize))
            {
                ms.Write(iv);

                ms.Write(
                   packetData.Array!,
                   packetData.Offset,
                   packetData.Count);

                if (ms.Length + 32 < packetInfo.SendExpandSize)
                    ms.Write(new byte[packetInfo.SendExpandSize - (ms.Length + 32)]);
            }
            else
                _aesPool.UseResource(aes256 =>
                {
                    aes256.GenerateIV();
                    iv = aes256.IV;

                    ms.Write(iv);

                    var key = Convert.FromBase64String(keyInfo.RefreshToken);
                    var keyBytes = new byte[32];
                    Buffer.BlockCopy(key, 0, keyBytes, 0, 32);

                    using (var encryptor = aes256.CreateEncryptor(keyBytes, iv))
                    using (var ms1 = new MemoryStream())
                    using (var cryptoStream = new CryptoStream(ms1, encryptor, CryptoStreamMode.Write))
                    {
                        cryptoStream.Write(
                           packetData.Array!,
                           packetData.Offset,
                           packetData.Count);
                        cryptoStream.FlushFinalBlock();

                        ms.Write(ms1.GetBuffer(), 0, (int)ms1.Length);

                        packetData = new ArraySegment<byte>(
                            ms1.GetBuffer(),
                            0,
                            (int)ms1.Length);
                    }
                });

            SecurePacketInfo? securePacketInfoOut = null;
            _hmacSha256Pool.UseResource(sha256 =>
            {
                sha256.Key = hmacKey;

                var hash = sha256.ComputeHash(ms.ToArray(), 0, (int)ms.Length);

                ms.Write(hash);

                securePacketInfoOut = new SecurePacketInfo(
                        ms.ToArray())
                {
                    Version = 11,

                    PacketType = WrapPackets.Secure,

                    InstallationId = keyInfo!.InstallationId,

                    Packet = packetData,
                    IV = new ArraySegment<byte>(iv),

                    Signature = new ArraySegment<byte>(hash),

                    FromPacket = packetInfo
                };
            });

            securePacketInfo = securePacketInfoOut;
            return true;
        }

        /// <summary>
        /// Receive-side entry after one of the parsing overloads. Version 8 always decrypts, while
        /// versions 9–11 share a path that also accepts a blank-IV plaintext payload; any other
        /// Version returns false with packet null.
        /// </summary>
        public bool TryGetPacket(
            IPEndPoint ipEndPoint,
            PacketKeyInfo? keyInfo,
            out PacketInfo? packet)
        {
            switch (Version)
            {
                case 8:
                    return TryGetPacket8(
                        ipEndPoint,
                        keyInfo,
                        out packet);
                case 9:
                case 10:
                case 11:
                    return TryGetPacket9toLatest(
                        ipEndPoint,
                        keyInfo,
                        out packet);
                default:
                    packet = null;
                    return false;
            }
        }

        /// <summary>
        /// Checks the key, verifies the HMAC over all wire bytes except the last 32, decrypts
        /// Packet in place and parses the plaintext into a PacketInfo.
        /// </summary>
        private bool TryGetPacket8(
            IPEndPoint ipEndPoint,
            PacketKeyInfo? keyInfo,
            out PacketInfo? packet)
        {
            packet = null;

            // Rejects keys that belong to neither a user nor a monitor, lack a token, or whose
            // access token has expired. Because the comparison is strict, a token expiring exactly
            // now still passes.
            if ((!keyInfo!.UserId.HasValue && !keyInfo.IsMonitor) ||
                (keyInfo.AccessToken == null) ||
                (keyInfo.RefreshToken == null) ||
                (keyInfo.AccessTokenExpiresAtUtc < DateTime.UtcNow))
                return false;

            var hmacKey = Encoding.UTF8.GetBytes(keyInfo.RefreshToken).Concat(
                Encoding.UTF8.GetBytes(keyInfo.AccessToken)).ToArray();

            byte[]? hash = null;
            _hmacSha256Pool.UseResource(sha256 =>
            {
                sha256.Key = hmacKey;

                // Hashes every byte of the received segment except the last 32, which in every
                // layout here is the signature.
                hash = sha256.ComputeHash(
                    _data.Array!,
                    _data.Offset,
                    _data.Count - 32);
            });

            // The signature is checked before any decryption, so a modified or wrongly keyed
            // packet never reaches the decryptor.
            if (!BytesExtensions.FastEquals(hash, Signature))
                return false;

            // Failures from base64 decoding, a key shorter than 32 bytes or bad padding during
            // decryption are all turned into a false return.
            try
            {
                var iv = new byte[16];
                Buffer.BlockCopy(
                    IV.Array,
                    IV.Offset,
                    iv,
                    0,
                    iv.Length);

                _aesPool.UseResource(aes256 =>
                {
                    var key = Convert.FromBase64String(keyInfo.RefreshToken);
                    var keyBytes = new byte[32];
                    Buffer.BlockCopy(key, 0, keyBytes, 0, 32);

                    using (var decryptor = aes256.CreateDecryptor(keyBytes, iv))
                    using (var cryptoStream = new System.Security.Cryptography.CryptoStream(
                        new System.IO.MemoryStream(
                            Packet.Array!,
                            Packet.Offset,
                            Packet.Count),
                        decryptor,
                        System.Security.Cryptography.CryptoStreamMode.Read))
                    using (var ms = new System.IO.MemoryStream())
                    {
                        cryptoStream.CopyTo(ms);

                        // Replaces the ciphertext segment with the plaintext, so after this call
                        // the instance's Packet no longer holds ciphertext.
                        Packet = new ArraySegment<byte>(
                            ms.GetBuffer(),
                            0,
                            (int)ms.Length);
                    }
                });
            }
            catch (Exception)
            {
                packet = null;
                return false;
            }

            // Parses the decrypted bytes, passing along the wrapper's Version.
            if(!PacketInfo.TryCreateFrom(
                Version,
                Packet,
                out packet))
                return false;
            return true;
        }
        /// <summary>
        /// Same key checks, HMAC verification and error handling as version 8; the IV's position
        /// differs between layouts, but the parsers have already located it.
        /// </summary>
        private bool TryGetPacket9toLatest(
            IPEndPoint ipEndPoint,
            PacketKeyInfo? keyInfo,
            out PacketInfo? packet)
        {
            packet = null;

            if ((!keyInfo!.UserId.HasValue && !keyInfo.IsMonitor) ||
                (keyInfo.AccessToken == null) ||
                (keyInfo.RefreshToken == null) ||
                (keyInfo.AccessTokenExpiresAtUtc < DateTime.UtcNow))
                return false;

            var hmacKey = Encoding.UTF8.GetBytes(keyInfo.RefreshToken).Concat(
                Encoding.UTF8.GetBytes(keyInfo.AccessToken)).ToArray();

            byte[]? hash = null;
            _hmacSha256Pool.UseResource(sha256 =>
            {
                sha256.Key = hmacKey;

                hash = sha256.ComputeHash(
                    _data.Array!,
                    _data.Offset,
                    _data.Count - 32);
            });

            if (!BytesExtensions.FastEquals(hash, Signature))
                return false;

            try
            {
                var iv = new byte[16];
                Buffer.BlockCopy(
                    IV.Array,
                    IV.Offset,
                    iv,
                    0,
                    iv.Length);

                // An all-zero IV marks the unencrypted ExpandToSize form. Packet then also
                // includes the zero padding that followed the serialized packet, and it is parsed
                // as is.
                if (BytesExtensions.FastEquals(iv, BlankIV))
                    return PacketInfo.TryCreateFrom(
                            Version,
                            Packet,
                            out packet);

                _aesPool.UseResource(aes256 =>
                {
                    var key = Convert.FromBase64String(keyInfo.RefreshToken);
                    var keyBytes = new byte[32];
                    Buffer.BlockCopy(key, 0, keyBytes, 0, 32);

                    using (var decryptor = aes256.CreateDecryptor(keyBytes, iv))
                    using (var cryptoStream = new System.Security.Cryptography.CryptoStream(
                        new System.IO.MemoryStream(
                            Packet.Array!,
                            Packet.Offset,
                            Packet.Count),
                        decryptor,
                        System.Security.Cryptography.CryptoStreamMode.Read))
                    using (var ms = new System.IO.MemoryStream())
                    {
                        cryptoStream.CopyTo(ms);

                        Packet = new ArraySegment<byte>(
                            ms.GetBuffer(),
                            0,
                            (int)ms.Length);
                    }
                });
            }
            catch (Exception)
            {
                packet = null;
                return false;
            }

            if(!PacketInfo.TryCreateFrom(
                Version,
                Packet,
                out packet))
                return false;

            return true;
        }

        /// <summary>
        /// Decides whether this built packet goes out as fragments. It returns true with the
        /// fragments, or false with null when the packet can be sent whole or the key's known
        /// protocol is below 10. It needs FromPacket when a size limit is exceeded, so it applies
        /// to instances from the send-side builders.
        /// </summary>
        public bool TrySplit(
            PacketKeyInfo key,
            out SplitPacketInfo[]? splitPacketInfos)
        {
            // A key with no ProtocolVersion passes; only an explicit value below 10 blocks
            // splitting.
            if ((key.ProtocolVersion.HasValue) &&
                (key.ProtocolVersion < 10))
            {
                splitPacketInfos = null;
                return false;
            }

            var maximumPacketSize = key.MaximumPacketSize;

            // Explicit fragmenting when the peer cannot auto-fragment and the data exceeds its
            // limit, unless NoFragmenting or ExpandToSize asks to keep it whole. Example:
            // MaximumPacketSize 1200 and 1500 bytes of data split with size 1200.
            if (!key.CanAutoFragment && _data.Count > maximumPacketSize
                && !FromPacket.SendFlags.HasFlag(PacketInfo.PacketSendFlags.NoFragmenting)
                && !FromPacket.SendFlags.HasFlag(PacketInfo.PacketSendFlags.ExpandToSize))
            {
                SplitPacketInfo.CreateFrom(maximumPacketSize, key, this, out splitPacketInfos);
                return true;
            }
            else if (_data.Count > 65000
                && !FromPacket.SendFlags.HasFlag(PacketInfo.PacketSendFlags.NoFragmenting)
                && !FromPacket.SendFlags.HasFlag(PacketInfo.PacketSendFlags.ExpandToSize))
            {
                // A peer that can auto-fragment still gets explicit fragments above 65000 bytes,
                // using the smaller of 65000 and its limit. Example: limit 1200 with 70000 bytes
                // gives size 1200; with 1500 bytes neither branch applies and false is returned.
                SplitPacketInfo.CreateFrom(Math.Min(65000, maximumPacketSize), key, this, out splitPacketInfos);
                return true;
            }

            splitPacketInfos = null;
            return false;
        }
    }
}
