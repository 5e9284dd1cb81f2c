/*
 * Groups developer helpers for RSA key-pair generation, base64url encoding, and creating a code
 * verifier, code challenge and random state value for a proof-key authorization flow. Run returns
 * false unconditionally.
 */
using System.Security.Cryptography;
using System.Text;
using CyriLio.Extensions;
using Serilog;

namespace TeldeTo.Cloud.Troubleshoot;

internal static class Sandbox
{
    static ILogger _logger = Log.ForContext(typeof(Sandbox));

    public static bool Run() => false;

    static async Task PlayTestAsync()
    {
    }

    static async Task PlayGenerateRsaKeysXmlAsync()
    {
        using (var rsa4096 = RSA.Create(4096))
        {
            var privateKeyXml = rsa4096.ToXmlString(true);
            var publicKeyXml = rsa4096.ToXmlString(false);
        }
    }

    /// <summary>
    /// Makes standard Base64 URL-safe by stripping padding and swapping '+' for '-' and '/' for
    /// '_'. Example: bytes FB FF become "+/8=", then "-_8".
    /// </summary>
    internal static string Base64UrlEncodeNoPadding(byte[] data)
        => Convert.ToBase64String(data)
            .TrimEnd('=')
            .Replace('+', '-')
            .Replace('/', '_');
    internal static string CreatePkceCodeVerifier()
    {
        // 32 random bytes encode to 44 Base64 characters with one '=', so the verifier is 43
        // characters long.
        Span<byte> bytes = stackalloc byte[32];
        RandomNumberGenerator.Fill(bytes);
        return Base64UrlEncodeNoPadding(bytes.ToArray());
    }
    internal static string CreatePkceCodeChallenge(string codeVerifier)
    {
        // The challenge is the base64url form of SHA-256 over the verifier's ASCII bytes; the
        // 32-byte hash also yields 43 characters.
        var hash = SHA256.HashData(Encoding.ASCII.GetBytes(codeVerifier));
        return Base64UrlEncodeNoPadding(hash);
    }

    static async Task PlayGenerateDropboxPkceAsync()
    {
        var codeVerifier = CreatePkceCodeVerifier();
        var codeChallenge = CreatePkceCodeChallenge(codeVerifier);
        var state = Base64UrlEncodeNoPadding(RandomNumberGenerator.GetBytes(16));
    }
}
