/*
 * Splits a 32-bit HRESULT into its severity bit, 13-bit facility and 16-bit code, then repacks
 * those parts into Value. It throws when the severity bit marks failure. The static helpers either
 * test the top bit directly or go through Parse to throw.
 */
using System;
using System.Runtime.InteropServices.ComTypes;
using System.Runtime.Versioning;
using System.Security.Cryptography.X509Certificates;

namespace CyriLio;

public static partial class WinError
{
    public class HRESULT
    {
        public readonly bool Success;
        public readonly ushort Facility;
        public readonly ushort Code;
        public readonly uint Value;

        public HRESULT(bool success, ushort facility, ushort code)
        {
            Success = success;
            Facility = facility;
            Code = code;
            // Casting int.MinValue to uint sets only the top bit, so failure with facility 7 and
            // code 5 gives 0x80070005.
            Value = (uint)(Success ? 0 : int.MinValue) | ((uint)Facility << 16) | Code;
        }

        public static HRESULT Parse(int hRESULT) => Parse((uint)hRESULT);
        public static HRESULT Parse(uint hRESULT)
        {
            bool isSuccess = (hRESULT & 0x80000000) == 0;
            // Bits 29 and 30 fall outside this mask, so Value rebuilt from a parsed result lacks
            // them.
            uint facility = (hRESULT >> 16) & 0x1FFF; // 13 bits
            uint code = hRESULT & 0xFFFF;

            return new HRESULT(isSuccess, (ushort)facility, (ushort)code);
        }

        public void ThrowIfError()
        {
            // The message shows Facility in decimal and Code as four hex digits, for example
            // Facility=7, Code=0x0005.
            if (!Success)
                throw new Exception($"HRESULT failed: Facility={Facility}, Code=0x{Code:X4}");
        }
    }

    public static bool HR_SUCCEEDED(uint hRESULT) => (hRESULT & 0x80000000) == 0;
    /// <summary>
    /// The int operand widens to long with sign extension, so any negative value tests as failed.
    /// </summary>
    public static bool HR_SUCCEEDED(int hRESULT) => (hRESULT & 0x80000000) == 0;

    public static bool HR_FAILED(uint hRESULT) => (hRESULT & 0x80000000) != 0;
    public static bool HR_FAILED(int hRESULT) => (hRESULT & 0x80000000) != 0;

    public static void HR_ThrowIfError(int hRESULT)
    {
        HR_ThrowIfError((uint)hRESULT);
    }
    public static void HR_ThrowIfError(uint hRESULT)
    {
        // Only the severity bit decides whether ThrowIfError throws.
        var v = HRESULT.Parse(hRESULT);
        v.ThrowIfError();
    }

}
