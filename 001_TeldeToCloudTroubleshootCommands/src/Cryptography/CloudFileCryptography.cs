/*
 * Seals a byte payload for one RSA key holder and opens it again, using the blob layout described
 * inside the class. Encrypt draws fresh AES and HMAC keys and an IV, encrypts with AES-256-CBC,
 * wraps both keys with RSA-OAEP-SHA1, writes the header and ciphertext into one stream and appends
 * an HMAC-SHA256 tag. Decrypt parses every field first, unwraps the keys, checks the tag and only
 * then decrypts. The XML helpers build an RSA key from .NET XML key text and call the same two
 * methods.
 */
using System.Buffers.Binary;
using System.Security.Cryptography;

namespace TeldeTo.Cloud.TroubleshootCommands.Cryptography;

public static class CloudFileCryptography
{
  // Blob format v1:
  // [0..3]  "CFC1"
  // [4]     version = 1
  // [5]     alg id  = 1 (RSA-OAEP-SHA1 + AES-256-CBC + HMAC-SHA256, Encrypt-then-MAC)
  // [6..7]  hdrLen (BE)
  // [..]    wrapped keys (RSA-OAEP-SHA1): aesKey (32B) || hmacKey (32B)
  // [..]    ivLen   (1B; fixed 16)
  // [..]    iv      (16B)
  // [..]    ctLen   (4B BE)
  // [..]    ct      ctLen bytes
  // [..]    tagLen  (1B=32)
  // [..]    tag     32B  (HMAC-SHA256 of (ver+alg+hdrLen+wrapped+ivLen+iv+ctLen+ct))
  private const byte Version = 1;
  /// <summary>
  /// Both sides must agree on these constants: Decrypt rejects any blob whose version, algorithm
  /// id, IV length byte or tag length byte differs from them.
  /// </summary>
  private const byte AlgId = 1;
  private static readonly byte[] Magic = "CFC1"u8.ToArray();
  private const int AesKeyLen = 32;
  private const int HmacKeyLen = 32;
  private const int IvLen = 16;
  private const int TagLen = 32;

  /// <summary>
  /// Each call uses new random keys and a new IV, so encrypting the same plaintext twice gives
  /// different blobs; the RSA key needs only its public part.
  /// </summary>
  public static byte[] Encrypt(RSA recipientPublicKey, ReadOnlySpan<byte> plaintext)
  {
    ArgumentNullException.ThrowIfNull(recipientPublicKey);

    // Generate random keys
    Span<byte> aesKey = stackalloc byte[AesKeyLen];
    Span<byte> hmacKey = stackalloc byte[HmacKeyLen];
    Span<byte> iv = stackalloc byte[IvLen];

    RandomNumberGenerator.Fill(aesKey);
    RandomNumberGenerator.Fill(hmacKey);
    RandomNumberGenerator.Fill(iv);

    // Encrypt data with AES-CBC
    byte[] ciphertext = AesCbcEncrypt(aesKey, iv, plaintext);

    // Wrap (aesKey||hmacKey) with RSA-OAEP-SHA1
    Span<byte> wrappedKeys = stackalloc byte[AesKeyLen + HmacKeyLen];
    aesKey.CopyTo(wrappedKeys.Slice(0, AesKeyLen));
    hmacKey.CopyTo(wrappedKeys.Slice(AesKeyLen, HmacKeyLen));
    // The wrapped length equals the RSA modulus size, for example 256 bytes for a 2048-bit key;
    // OAEP with SHA-1 on that key accepts up to 214 bytes, so the 64 key bytes fit.
    byte[] wrappedEnc = recipientPublicKey.Encrypt(wrappedKeys.ToArray(), RSAEncryptionPadding.OaepSHA1);

    // Build content to MAC (ver..ct)
    using var ms = new MemoryStream(Magic.Length + 1 + 1 + 2 + wrappedEnc.Length + 1 + IvLen + 4 + ciphertext.Length + 1 + TagLen);
    ms.Write(Magic);                       // CFC1
    ms.WriteByte(Version);                 // version
    ms.WriteByte(AlgId);                   // alg id
    // Two big-endian bytes hold the wrapped length, so 256 is written as 0x01 0x00; Decrypt reads
    // exactly this many bytes back as the wrapped keys.
    WriteUInt16BE(ms, (ushort)wrappedEnc.Length); // HdrLen
    ms.Write(wrappedEnc);                  // Wrapped encrypted keys
    ms.WriteByte(IvLen);                   // IV len
    ms.Write(iv);                          // IV
    WriteUInt32BE(ms, (uint)ciphertext.Length); // CtLen
    ms.Write(ciphertext);                  // CT

    byte[] macInput = ms.ToArray();
    // The tag covers the version byte through the ciphertext but not the magic, which matches the
    // slice Decrypt takes. The stream is copied before the tag is written, so the tag is not part
    // of its own input.
    byte[] tag = ComputeHmacSha256(hmacKey, macInput.AsSpan(Magic.Length)); // MAC over ver..ct

    ms.WriteByte(TagLen);                  // TagLen
    ms.Write(tag);                         // TAG

    // Zero sensitive locals (best-effort)
    CryptographicOperations.ZeroMemory(aesKey);
    CryptographicOperations.ZeroMemory(hmacKey);
    CryptographicOperations.ZeroMemory(wrappedKeys);

    // This second copy also holds the tag length byte and the 32-byte tag, giving the complete
    // blob.
    return ms.ToArray();
  }

  /// <summary>
  /// Throws CryptographicException on a wrong magic, version, algorithm, length byte, key unwrap or
  /// tag, and EndOfStreamException when the blob ends before a field is complete.
  /// </summary>
  public static byte[] Decrypt(RSA recipientPrivateKey, ReadOnlySpan<byte> blob)
  {
    ArgumentNullException.ThrowIfNull(recipientPrivateKey);

    using var s = new MemoryStream(blob.ToArray(), writable: false);

    // Magic
    var magicRead = ReadBytesExactly(s, Magic.Length);
    if (!magicRead.AsSpan().SequenceEqual(Magic))
    {
      throw new CryptographicException("Invalid blob magic.");
    }

    // Version
    int ver = s.ReadByte();
    // ReadByte returns -1 at the end of the stream, so a blob cut off right after the magic fails
    // here with version -1.
    if (ver != Version)
    {
      throw new CryptographicException($"Unsupported version: {ver}");
    }

    // Alg
    int alg = s.ReadByte();
    if (alg != AlgId)
    {
      throw new CryptographicException($"Unsupported algorithm id: {alg}");
    }

    // HdrLen
    ushort hdrLen = ReadUInt16BE(s);

    // WrappedEnc
    var wrappedEnc = ReadBytesExactly(s, hdrLen);

    // IVLen & IV
    int ivLen = s.ReadByte();
    if (ivLen != IvLen)
    {
      throw new CryptographicException("Invalid IV length.");
    }
    var iv = ReadBytesExactly(s, ivLen);

    // CtLen & CT
    uint ctLen = ReadUInt32BE(s);
    // The checked cast turns a length above int.MaxValue into an OverflowException instead of a
    // negative count.
    var ct = ReadBytesExactly(s, checked((int)ctLen));

    // TagLen & TAG
    int tagLen = s.ReadByte();
    if (tagLen != TagLen)
    {
      throw new CryptographicException("Invalid tag length.");
    }
    var tag = ReadBytesExactly(s, TagLen);

    // Unwrap keys
    byte[] wrappedPlain = recipientPrivateKey.Decrypt(wrappedEnc, RSAEncryptionPadding.OaepSHA1);
    if (wrappedPlain.Length != AesKeyLen + HmacKeyLen)
    {
      throw new CryptographicException("Invalid key material length.");
    }

    Span<byte> aesKey = stackalloc byte[AesKeyLen];
    Span<byte> hmacKey = stackalloc byte[HmacKeyLen];
    wrappedPlain.AsSpan(0, AesKeyLen).CopyTo(aesKey);
    wrappedPlain.AsSpan(AesKeyLen, HmacKeyLen).CopyTo(hmacKey);

    // Verify MAC over ver..ct
    int macEndExclusive = blob.Length - (1 /*TagLen byte*/ + TagLen);
    var contentToMac = blob.Slice(Magic.Length, (macEndExclusive - Magic.Length));
    var tagCalc = ComputeHmacSha256(hmacKey, contentToMac);

    // FixedTimeEquals takes the same time whichever byte differs, so timing does not reveal how
    // much of a tag matched.
    if (!CryptographicOperations.FixedTimeEquals(tagCalc, tag))
    {
      throw new CryptographicException("Authentication failed (HMAC mismatch).");
    }

    // Decrypt ciphertext
    byte[] pt = AesCbcDecrypt(aesKey, iv, ct);

    // Zero sensitive locals
    CryptographicOperations.ZeroMemory(aesKey);
    CryptographicOperations.ZeroMemory(hmacKey);
    CryptographicOperations.ZeroMemory(wrappedPlain);

    return pt;
  }

  /// <summary>
  /// Parses key text in the .NET RSAKeyValue XML format, and the RSA object is disposed once
  /// Encrypt returns. The decrypt variant needs XML that includes the private parameters.
  /// </summary>
  public static byte[] EncryptWithPublicKeyXml(string publicKeyXml, ReadOnlySpan<byte> plaintext)
  {
    using var rsa = RSA.Create();
    rsa.FromXmlString(publicKeyXml); // .NET Framework XML format
    return Encrypt(rsa, plaintext);
  }

  public static byte[] DecryptWithPrivateKeyXml(string privateKeyXml, ReadOnlySpan<byte> blob)
  {
    using var rsa = RSA.Create();
    rsa.FromXmlString(privateKeyXml); // .NET Framework XML format
    return Decrypt(rsa, blob);
  }

  /// <summary>
  /// A single TransformFinalBlock call encrypts the whole input and appends the PKCS7 padding.
  /// </summary>
  private static byte[] AesCbcEncrypt(ReadOnlySpan<byte> key, ReadOnlySpan<byte> iv, ReadOnlySpan<byte> plaintext)
  {
    using var aes = Aes.Create();
    aes.Mode = CipherMode.CBC;
    aes.Padding = PaddingMode.PKCS7;
    aes.KeySize = 256;
    aes.Key = key.ToArray();
    aes.IV = iv.ToArray();

    using var enc = aes.CreateEncryptor();
    byte[] output = enc.TransformFinalBlock(plaintext.ToArray(), 0, plaintext.Length);
    return output;
  }

  private static byte[] AesCbcDecrypt(ReadOnlySpan<byte> key, byte[] iv, byte[] ciphertext)
  {
    using var aes = Aes.Create();
    aes.Mode = CipherMode.CBC;
    aes.Padding = PaddingMode.PKCS7;
    aes.KeySize = 256;
    aes.Key = key.ToArray();
    aes.IV = iv;

    using var dec = aes.CreateDecryptor();
    // Strips the PKCS7 padding and throws CryptographicException if the final block's padding is
    // malformed.
    var output = dec.TransformFinalBlock(ciphertext, 0, ciphertext.Length);
    return output;
  }

  /// <summary>
  /// Produces the 32-byte tag length that Encrypt writes and Decrypt expects.
  /// </summary>
  private static byte[] ComputeHmacSha256(ReadOnlySpan<byte> key, ReadOnlySpan<byte> data)
  {
    using var h = new HMACSHA256(key.ToArray());
    return h.ComputeHash(data.ToArray());
  }

  private static void WriteUInt16BE(Stream s, ushort v)
  {
    Span<byte> buf = stackalloc byte[2];
    BinaryPrimitives.WriteUInt16BigEndian(buf, v);
    s.Write(buf);
  }

  private static ushort ReadUInt16BE(Stream s)
  {
    Span<byte> b = stackalloc byte[2];
    ReadExactly(s, b);
    return BinaryPrimitives.ReadUInt16BigEndian(b);
  }

  private static void WriteUInt32BE(Stream s, uint v)
  {
    Span<byte> buf = stackalloc byte[4];
    BinaryPrimitives.WriteUInt32BigEndian(buf, v);
    s.Write(buf);
  }

  private static uint ReadUInt32BE(Stream s)
  {
    Span<byte> b = stackalloc byte[4];
    ReadExactly(s, b);
    return BinaryPrimitives.ReadUInt32BigEndian(b);
  }

  /// <summary>
  /// Stream.Read may return fewer bytes than requested, so both readers loop until the buffer is
  /// full; a return of 0 means the data ran out and becomes EndOfStreamException. A length of 0
  /// returns an empty array without reading.
  /// </summary>
  private static byte[] ReadBytesExactly(Stream s, int len)
  {
    var buf = new byte[len];
    int off = 0;
    while (off < len)
    {
      int r = s.Read(buf, off, len - off);
      if (r <= 0)
      {
        throw new EndOfStreamException();
      }
      off += r;
    }
    return buf;
  }

  private static void ReadExactly(Stream s, Span<byte> dest)
  {
    int offset = 0;
    while (offset < dest.Length)
    {
      int n = s.Read(dest.Slice(offset));
      if (n <= 0)
      {
        throw new EndOfStreamException();
      }
      offset += n;
    }
  }
}
