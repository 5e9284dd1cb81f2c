/*
 * Checks RSA-PSS signatures over SHA-512 hashes against one embedded public key. It handles two
 * inputs: a file on disk with a separately supplied Base64 signature, or a self-contained signed
 * stream. The stream layout is a 4-byte version, then the payload, then a raw signature whose
 * length equals the key size in bytes. For streams, the payload is buffered in memory, hashed and
 * verified, then returned rewound so the text helper or any other caller can read it.
 */
using System.Security;
using System.Security.Cryptography;
using System.Text;
using Serilog;

namespace TeldeTo.Cloud.Troubleshoot.Extensions;

internal static class EncryptionExtensions
{
    static ILogger _logger = Log.ForContext(typeof(EncryptionExtensions));

    /// <summary>
    /// Only streams whose leading version field equals this value are accepted; any other value
    /// fails before hashing starts.
    /// </summary>
    private const int SignatureVersion = 1;
    /// <summary>
    /// Public key in RSA XML form, shared by both verification paths; each call imports it into a
    /// fresh RSA instance.
    /// </summary>
    private static readonly string PublicRsaKey = Encoding.UTF8.GetString(Convert.FromBase64String(""));

    /// <summary>
    /// Hashes the whole file with SHA-512 while still letting other readers open it, then checks
    /// the Base64 signature with PSS padding. A missing file, bad Base64, an unreadable key and a
    /// mismatching signature all surface as the same SecurityException, so callers cannot tell the
    /// causes apart; success returns nothing.
    /// </summary>
    internal static void VerifySignature(this string fileFullName, string updateSignature)
    {
        _logger.Information("Verifying '{file}'...", fileFullName);
        try
        {
            byte[] hashValue;
            using (var sha512 = SHA512.Create())
            {
                using (var fileStream = new FileStream(
                        fileFullName,
                        FileMode.Open,
                        FileAccess.Read,
                        FileShare.Read
                    )
                )
                {
                    hashValue = sha512.ComputeHash(fileStream);
                }
            }

            var updateSignatureBytes = Convert.FromBase64String(updateSignature);
            using (var rsa = RSA.Create())
            {
                rsa.FromXmlString(PublicRsaKey);

                if (!rsa.VerifyHash(hashValue, updateSignatureBytes, HashAlgorithmName.SHA512, RSASignaturePadding.Pss))
                {
                    // This bare exception only routes a failed check into the catch below, where
                    // it is replaced.
                    throw new Exception();
                }
            }
        }
        catch
        {
            throw new SecurityException("Authenticity verification failed.");
        }
    }

    /// <summary>
    /// Verifies signature and returns the content as string. It first reads the entire stream in memory and then verifies the signature.
    /// <para>The stream should start with a 4 byte SignatureVersion (little endian) and end with the raw signature.</para>
    /// </summary>
    /// <param name="signedStream">Seekable signed stream.</param>
    /// <param name="encoding">Encoding of the text. Uses UTF8 by default.</param>
    /// <exception cref="SecurityException">Thrown when the signature version is unsupported or signature verification fails.</exception>
    internal static async Task<string> VerifySignatureAndGetTextAsync(this Stream signedStream, Encoding? encoding = default, CancellationToken cancellationToken = default)
    {
        var contentsStream = await VerifySignatureAndGetContentsAsync(signedStream, cancellationToken);
        await using var _ = contentsStream;
        using var sr = new StreamReader(contentsStream, encoding ?? Encoding.UTF8);
        return await sr.ReadToEndAsync(cancellationToken);
    }

    /// <summary>
    /// The version is read from the current position while all lengths use the full Length, so the
    /// stream is expected to sit at offset 0. The returned MemoryStream belongs to the caller, who
    /// must dispose it.
    /// </summary>
    internal static async Task<Stream> VerifySignatureAndGetContentsAsync(this Stream signedStream, CancellationToken cancellationToken)
    {
        using var rsa4096 = RSA.Create();
        rsa4096.FromXmlString(PublicRsaKey);
        // With a 4096-bit key, the signature occupies the last 512 bytes of the stream.
        var signatureLength = rsa4096.KeySize / 8;

        if (!signedStream.CanSeek)
        {
            throw new Exception("Signed stream must be seekable.");
        }

        // Equal lengths are rejected too, so at least one payload byte is required. For example,
        // with a 512-byte signature a 516-byte stream fails and a 517-byte stream passes.
        if (signedStream.Length <= 4 + signatureLength)
        {
            throw new SecurityException("Signed stream is too short.");
        }

        var signatureVersionBytes = new byte[4];
        await signedStream.ReadExactlyAsync(signatureVersionBytes.AsMemory(0, 4), cancellationToken);
        var signatureVersion = BitConverter.ToInt32(signatureVersionBytes);
        if (signatureVersion != SignatureVersion)
        {
            throw new SecurityException($"Unsupported encryption version: {signatureVersion}");
        }

        // Keep everything between signature version and signature, in memory.
        var contentsLength = signedStream.Length - 4 - signatureLength;
        // CopyToAsync pulls everything after the version, including the signature, and SetLength
        // then cuts off the trailing signature bytes. Example: a 1,000-byte stream with a 512-byte
        // signature copies 996 bytes, which are truncated to 484.
        var contentsStream = new MemoryStream();
        await signedStream.CopyToAsync(contentsStream, cancellationToken);
        contentsStream.SetLength(contentsLength);
        using var sha512 = SHA512.Create();
        // The copy left the position at the end, so without this rewind the hash would cover zero
        // bytes.
        contentsStream.Seek(0, SeekOrigin.Begin);
        byte[] hash = await sha512.ComputeHashAsync(contentsStream, cancellationToken);

        // Read signature
        signedStream.Seek(-signatureLength, SeekOrigin.End);
        byte[] signature = new byte[signatureLength];
        await signedStream.ReadExactlyAsync(signature.AsMemory(0, signatureLength), cancellationToken);

        if (!rsa4096.VerifyHash(hash, signature, HashAlgorithmName.SHA512, RSASignaturePadding.Pss))
        {
            throw new SecurityException("Invalid signature.");
        }

        // Rewound again so the caller reads the payload from its first byte.
        contentsStream.Seek(0, SeekOrigin.Begin);
        return contentsStream;
    }
}
