namespace TeldeTo.Cloud.ClientLibrary.Info
{
  using System;
  using System.Security.Cryptography;
  using System.Text;

  /// <summary>
  /// Name-based version 5 GUID: the same text always gives the same GUID. No namespace bytes are
  /// hashed in, only the UTF-8 text.
  /// </summary>
  public class GuidV5
  {
    public Guid Value { get; private set; }

    public GuidV5(string text)
    {
      if (string.IsNullOrEmpty(text))
      {
        throw new ArgumentException("GuidV5 text cannot be empty.", "text");
      }

      this.Value = Create(text);
    }

    private static Guid Create(String name)
    {
      // Convert the name to a sequence of bytes.

      byte[] bytes = Encoding.UTF8.GetBytes(name);

      // Compute the SHA-1 hash of the name.

      byte[] hash;

      using (HashAlgorithm algorithm = SHA1.Create())
      {
        hash = algorithm.ComputeHash(bytes);
      }

      // Copy the first 16 bytes of the 20-byte hash into a fixed array.

      byte[] guid = new byte[16];
      Array.Copy(hash, 0, guid, 0, 16);

      // Turn the fixed array into a GUID and return it to the caller.

      guid[6] = (byte)((guid[6] & 0x0f) | 0x50);

      // Variant bits set to binary 10 (RFC 4122).
      guid[8] = (byte)((guid[8] & 0x3f) | 0x80);

      // Guid(byte[]) reads the first three fields little-endian; the swap keeps the hash order in
      // the string form.
      SwapByteOrder(guid);

      return new Guid(guid);
    }

    private static void SwapByteOrder(byte[] guid)
    {
      SwapBytes(guid, 0, 3);
      SwapBytes(guid, 1, 2);
      SwapBytes(guid, 4, 5);
      SwapBytes(guid, 6, 7);
    }

    private static void SwapBytes(byte[] guid, int left, int right)
    {
      byte temp = guid[left];
      guid[left] = guid[right];
      guid[right] = temp;
    }
  }
}
