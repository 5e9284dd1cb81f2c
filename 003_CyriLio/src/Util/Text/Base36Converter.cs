/*
 * Turns bytes into base-36 text by reading them as one unsigned little-endian integer, and makes
 * random base-36 strings of a chosen length from a cryptographic random source. Either method can
 * use lower or upper case digits.
 */
using System.Numerics;
using System.Runtime.InteropServices;
using System.Security.Cryptography;

namespace CyriLio.Util.Text;

public class Base36Converter
{
    public enum CaseTypes
    {
        Upper,
        Lower,
    }

    private const string CharsetLower = "0123456789abcdefghijklmnopqrstuvwxyz";
    private const string CharsetUpper = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ";

    /// <summary>
    /// Returns null for empty input and "0" when every byte is zero. Because the bytes are read
    /// little-endian, trailing zero bytes add nothing: {0x01} and {0x01, 0x00} both give "1".
    /// </summary>
    public static string? Encode(ReadOnlySpan<byte> bytes, CaseTypes caseType = CaseTypes.Lower)
    {
        if (bytes.IsEmpty)
        {
            return null;
        }

        BigInteger bigInt = new(bytes, true);
        if (bigInt.IsZero)
        {
            return "0";
        }

        List<char> chars = [];
        string charset = caseType == CaseTypes.Upper ? CharsetUpper : CharsetLower;
        // Digits come out least significant first. For example, 72 gives rem 0 and then rem 2, so
        // "20" after the reverse.
        while (bigInt > 0)
        {
            bigInt = BigInteger.DivRem(bigInt, 36, out BigInteger rem);
            chars.Add(charset[(int)rem]);
        }

        chars.Reverse();

        return new string(CollectionsMarshal.AsSpan(chars));
    }

    public static string? Generate(int length, CaseTypes caseType = CaseTypes.Lower)
    {
        if (length < 0)
        {
            throw new ArgumentOutOfRangeException(nameof(length), "Length must be non-negative.");
        }

        if (length == 0)
        {
            return null;
        }

        string charset = caseType == CaseTypes.Upper ? CharsetUpper : CharsetLower;
        // Each character is drawn from the 36-symbol charset by RandomNumberGenerator, so the
        // result is exactly length characters long.
        return RandomNumberGenerator.GetString(charset, length);
    }
}
