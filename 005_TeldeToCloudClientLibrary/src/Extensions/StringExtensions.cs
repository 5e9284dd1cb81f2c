/*
 * Encrypts and decrypts strings and byte arrays with AES-GCM under AESKey, writing the output as
 * nonce, then tag, then ciphertext. The string overloads convert with UTF-8 and Base64 and then
 * call the byte-array Encrypt and Decrypt, which do the work. GenerateKey returns a new random key
 * string and leaves AESKey unchanged.
 */
using BelviRo.Extensions;
using Serilog;
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace TeldeTo.Cloud.ClientLibrary.Extensions
{
    public static class StringExtensions
    {
        private static readonly ILogger _logger = Log.ForContext(typeof(StringExtensions));

        // Static AES key (base64 encoded)
        private static readonly byte[] AESKey = Convert.FromBase64String("AAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAA=");

        // Encrypt string to AES
        public static string EncryptToString(this string plaintext)
        {
            return Convert.ToBase64String(plaintext.Encrypt());
        }

        // Encrypt bytes to AES
        public static string EncryptToString(this byte[] data)
        {
            return Convert.ToBase64String(data.Encrypt());
        }

        // Encrypt string to AES
        public static byte[] Encrypt(this string plaintext)
        {
            return Encoding.UTF8.GetBytes(plaintext).Encrypt();
        }

        // Encrypt bytes to AES
        public static byte[] Encrypt(this byte[] data)
        {
            // Generate random 12-byte nonce (IV)
            // AES/GCM requires 12-16 bytes for nonce (IV), common choice is 12 bytes (96 bits)
            byte[] nonce = new byte[12];
            // Each call draws a fresh random nonce, so encrypting the same input twice gives
            // different output.
            using (var rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(nonce);
            }

            using (var aesGcm = new AesGcm(AESKey, 16)) // Tag size of 128 bits (16 bytes)
            {
                var msg = data;
                // GCM adds no padding, so the ciphertext is exactly as long as the plaintext.
                byte[] cipher = new byte[msg.Length];
                byte[] tag = new byte[16]; // Authentication tag is always 128 bits (16 bytes)
                aesGcm.Encrypt(nonce, msg, cipher, tag, /*associatedData:*/ null);

                // Output: nonce || tag || cipher
                var combined = new byte[nonce.Length + tag.Length + cipher.Length];
                // Example: 5 bytes of plaintext give 12 + 16 + 5 = 33 bytes, which EncryptToString
                // turns into 44 Base64 characters.
                Buffer.BlockCopy(nonce, 0, combined, 0, nonce.Length);
                Buffer.BlockCopy(tag, 0, combined, nonce.Length, tag.Length);
                Buffer.BlockCopy(cipher, 0, combined, nonce.Length + tag.Length, cipher.Length);

                return combined;
            }
        }

        // Decrypt bytes to string
        public static string DecryptToString(this byte[] encryptedData)
        {
            return Encoding.UTF8.GetString(encryptedData.Decrypt());
        }

        public static byte[] Decrypt(this byte[] encryptedData)
        {
            var combined = encryptedData;

            byte[] nonce = new byte[12];
            byte[] tag = new byte[16];
            // Input must hold at least 28 bytes, the nonce plus the tag. Anything shorter makes
            // this length negative, and the array allocation throws. The split mirrors the layout
            // that Encrypt writes.
            byte[] cipher = new byte[combined.Length - nonce.Length - tag.Length];
            Buffer.BlockCopy(combined, 0, nonce, 0, nonce.Length);
            Buffer.BlockCopy(combined, nonce.Length, tag, 0, tag.Length);
            Buffer.BlockCopy(combined, nonce.Length + tag.Length, cipher, 0, cipher.Length);

            using (var aesGcm = new AesGcm(AESKey, 16))
            {
                byte[] plaintextBytes = new byte[cipher.Length];
                // The tag is checked, and a CryptographicException is thrown if the nonce, tag or
                // ciphertext were altered or a different key was used; no plaintext is returned in
                // that case.
                aesGcm.Decrypt(nonce, cipher, tag, plaintextBytes, /*associatedData:*/ null);

                return plaintextBytes;
            }
        }

        // Decrypt string to string
        public static string DecryptToString(this string encryptedText)
        {
            // Expects Base64 text such as EncryptToString produces; other text throws
            // FormatException before decryption starts.
            return DecryptToString(Convert.FromBase64String(encryptedText));
        }

        // Decrypt string to bytes
        public static byte[] Decrypt(this string encryptedText)
        {
            return Decrypt(Convert.FromBase64String(encryptedText));
        }

        public static string GenerateKey()
        {
            // 32 random bytes form a 256-bit AES key, returned as 44 Base64 characters.
            byte[] key = new byte[32];
            using (var rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(key);
            }
            return Convert.ToBase64String(key);
        }
    }
}
