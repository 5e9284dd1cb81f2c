/*
 * Stores a 128-bit XxHash128 of a string's UTF-16 code units together with its length, so a string
 * can later be checked against the fingerprint without keeping the string. A null string is
 * treated as empty in both FromString and EqualsString.
 */
using System.IO.Hashing;
using System.Runtime.InteropServices;

namespace CyriLio.Util.Text;

public readonly record struct StringFingerprint(
    UInt128 Hash,
    int Length)
{
    public static StringFingerprint FromString(string value)
    {
        value ??= string.Empty;

        ReadOnlySpan<char> valueSpan = value.AsSpan();
        ReadOnlySpan<byte> valueBytes = MemoryMarshal.AsBytes(valueSpan);

        UInt128 hash = XxHash128.HashToUInt128(valueBytes);

        return new StringFingerprint(hash, value.Length);
    }

    public bool EqualsString(string value)
    {
        value ??= string.Empty;

        // The length test runs first, so strings of a different length are rejected without
        // hashing.
        if (value.Length != Length)
        {
            return false;
        }

        ReadOnlySpan<char> valueSpan = value.AsSpan();
        ReadOnlySpan<byte> valueBytes = MemoryMarshal.AsBytes(valueSpan);

        UInt128 hash = XxHash128.HashToUInt128(valueBytes);

        return hash == Hash;
    }

    public override string ToString()
    {
        // X16 pads the hash to at least 16 hex digits, and a 128-bit value can print up to 32.
        return $"{Hash:X16}-{Length}";
    }
}
