/*
 * Wraps one native SMART vendor threshold record and renders its fields as hexadecimal text.
 */
using System.Text;
namespace CyriLio.Info.Acs.Smart;
public class SmartVendorThreshold
{
    private readonly CyriLio.Smart.SMART_VENDOR_THRESHOLD _native;
    public CyriLio.Smart.SMART_VENDOR_THRESHOLD Native => _native;
    /// <summary>
    /// Builds text such as "ID=0x05, Value=0x0A, Reserved=0x" followed by every reserved byte as
    /// two uppercase hex digits with no separators.
    /// </summary>
    public string RawHex
    {
        get
        {
            var sb = new StringBuilder();
            sb.Append($"ID=0x{_native.ID:X2}, ");
            sb.Append($"Value=0x{_native.Value:X2}, ");
            sb.Append("Reserved=0x");
            foreach (byte b in _native.Reserved)
            {
                sb.Append(b.ToString("X2"));
            }
            return sb.ToString();
        }
    }
    public SmartVendorThreshold(CyriLio.Smart.SMART_VENDOR_THRESHOLD _native)
    {
        this._native = _native;
    }
}
