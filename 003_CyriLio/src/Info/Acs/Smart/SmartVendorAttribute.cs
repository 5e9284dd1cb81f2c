/*
 * Wraps one raw SMART vendor attribute together with its SmartAttributeMeaning and turns it into
 * display text, warning decisions and normalized numbers. The raw bytes are exposed through three
 * lazily cached integers. Raw6Value holds the six raw bytes. Raw7Value adds Reserved as a seventh
 * byte. Raw8Value puts Value and Minimum below the six raw bytes. The meaning picks the path: its
 * Format drives GetRawHumanText, its Warning drives HasWarning, GetWarningHumanText and
 * GetWarningValue, and its AttributeType drives GetAttributeTypeNormalizedValue. HasWarning reuses
 * GetWarningValue for the ignore setting and the normalized power-on time for the MTBF check, and
 * GetMeaningLimitNormalizedValue returns limits in those same normalized units. The text, warning
 * and normalization methods catch exceptions, log them and return null or a negative result
 * instead of throwing.
 */
using System;
using System.Buffers.Binary;
using System.Globalization;
using System.Text;
using CyriLio.Util;
using BelviRo;
using BelviRo.Extensions;
using Serilog;
using Str = BelviRo.Str;

namespace CyriLio.Info.Acs.Smart;

/// <summary>
/// The native attribute and the meaning are assigned only in the constructor, which is what lets
/// the three raw caches be filled once on first read and never reset.
/// </summary>
public class SmartVendorAttribute
{
    /// <summary>
    /// Contextual logger used by GetRawHumanText and HasWarning for their debug-level failure logs;
    /// GetWarningHumanText and GetAttributeTypeNormalizedValue log through the static Log class
    /// instead.
    /// </summary>
    private static readonly ILogger Logger = Log.ForContext<SmartVendorAttribute>();

    /// <summary>
    /// Attribute record as read from the drive; its ID, Status, Value, Minimum, Raw array and
    /// Reserved byte feed every decoder in this class.
    /// </summary>
    private CyriLio.Smart.SMART_VENDOR_ATTRIBUTE _nativeValue;
    /// <summary>
    /// Decoding and warning rules for this attribute: Format, Warning, AttributeType, the ignore
    /// settings and the optional limits in Meanings.
    /// </summary>
    private SmartAttributeMeaning _meaningValue;

    /// <summary>
    /// Lazy caches for the three integer views of the raw bytes; each stays null until its property
    /// is first read.
    /// </summary>
    private ulong? _raw6Value;
    private ulong? _raw7Value;
    private ulong? _raw8Value;


    public CyriLio.Smart.SMART_VENDOR_ATTRIBUTE Native => _nativeValue;

    public SmartAttributeMeaning Meaning => _meaningValue;

    /// <summary>
    /// Fixed-order diagnostic dump of every native field in hex. The raw part prints Raw6Value as
    /// 12 hex digits, one pair per raw byte, and the Minimum byte is labelled Worst.
    /// GetRawHumanText falls back to this string for formats it has no case for.
    /// </summary>
    public string RawHex
    {
        get
        {
            var output = new StringBuilder();

            output.Append($"ID=0x{_nativeValue.ID:X2}, ");
            output.Append($"Status=0x{(ushort) _nativeValue.Status:X4}, ");

            output.Append($"Value=0x{_nativeValue.Value:X2}, ");
            output.Append($"Worst=0x{_nativeValue.Minimum:X2}, ");

            output.Append($"RAW=0x{Raw6Value:X12}, ");

            output.Append($"Reserved=0x{_nativeValue.Reserved:X2}");

            return output.ToString();
        }
    }

    /// <summary>
    /// The six raw bytes read as one unsigned integer, computed on first access and cached.
    /// </summary>
    public ulong Raw6Value
    {
        get
        {
            if (!_raw6Value.HasValue)
            {
                //    The meaning of byte 6 is very vendor-specific, especially if you use firmware data.

                //    Byte-6 could be a totally different reading on a totally different attribute, 
                // or even be an ordinal reading from another attribute.

                var bytes = new byte[8];
                // Copying into a zeroed eight-byte buffer leaves the top two bytes at zero, so the
                // value is always below 2^48.
                Buffer.BlockCopy(_nativeValue.Raw, 0, bytes, 0, 6);

                // BitConverter reads in the machine's byte order; on a little-endian machine raw
                // bytes 10 27 00 00 00 00 give 10000.
                _raw6Value = BitConverter.ToUInt64(bytes, 0);
            }

            return _raw6Value!.Value;
        }
    }

    /// <summary>
    /// Raw6Value plus the Reserved byte as byte 6, giving a 56-bit value. Hours4Milliseconds3,
    /// ErrCount3ErrTotal4 and JM_FlashId read this wider view.
    /// </summary>
    public ulong Raw7Value
    {
        get
        {
            if (_raw7Value == null)
            {
                var bytes = new byte[8];

                Buffer.BlockCopy(_nativeValue.Raw, 0, bytes, 0, 6);
                bytes[6] = _nativeValue.Reserved;

                _raw7Value = BitConverter.ToUInt64(bytes, 0);
            }

            return _raw7Value.Value;
        }
    }

    /// <summary>
    /// Puts Value and Minimum in the two lowest bytes and shifts the six raw bytes up by 16 bits.
    /// </summary>
    public ulong Raw8Value
    {
        get
        {
            if (_raw8Value == null)
            {
                byte[] bytes = new byte[8];

                bytes[0] = _nativeValue.Value;
                bytes[1] = _nativeValue.Minimum;
                // Example on a little-endian machine: Value 0x64, Minimum 0 and Raw 01 00 00 00 00
                // 00 give 0x10064, which is 65636.
                Buffer.BlockCopy(_nativeValue.Raw, 0, bytes, 2, 6);

                _raw8Value = BitConverter.ToUInt64(bytes, 0);
            }

            return _raw8Value.Value;
        }
    }

    public string Name => _meaningValue.Name;

    public string Description => _meaningValue.Description;

    /// <summary>
    /// True when the PreFailAdvisory bit is set in Status, whatever the other status bits are.
    /// </summary>
    public bool IsPreFailureType => (_nativeValue.Status & CyriLio.Smart.StatusFlags.PreFailAdvisory) == CyriLio.Smart.StatusFlags.PreFailAdvisory;

    public SmartVendorAttribute(CyriLio.Smart.SMART_VENDOR_ATTRIBUTE native, SmartAttributeMeaning meaning)
    {
        _nativeValue = native;
        _meaningValue = meaning;
    }

    /// <summary>
    /// Unit family chosen by GetAttributeTypeNormalizedValue; None, SsdLife and any type without a
    /// case there give null.
    /// </summary>
    public enum AttributeTypes
    {
        None,
        DiskTemperature,
        PowerOnTime,
        Writes,
        Reads,
        SsdLife,
        SsdLifeUsed,
        SsdLifeRemaining,
        LoadCycleCount
    }

    /// <summary>
    /// Selects how GetRawHumanText decodes the bytes; GetAttributeTypeNormalizedValue and the
    /// failure-block warnings also branch on it.
    /// </summary>
    public enum RawHumanFormats
    {
        Default,
        Raw1,
        Raw2,
        Raw6,
        Raw8,
        Minutes,
        Seconds,
        _30Seconds,
        Hours4Milliseconds3,
        TemperatureCWithMinMax,
        TemperatureC_x10,
        Raw2_n3,
        Ms2AvgMs2,
        Load3Unload3,
        ErrCount3ErrTotal4,
        Percent_x1024,
        Percent,
        Percent_Raw8,
        Avg3Max3,
        Good3System3,
        Hours,
        Bool_0False,
        Hours_Raw8,
        MB1,
        MB32,
        Bytes,
        GB1,
        JM_FlashId,
        JM_FirmwareVersion,
        JM_EccFailRecord,
        JM_EraseCount,
        JM_BlockCount,
        SSS_MinimumSpares,
        Percent_Value_Sandforce,
        GB64,
        Raw2_2_1_1,
        B512,
        B512_Raw8,
        Percent_Raw6,
        Percent_Value,
        Percent_Value_200_to_100,
        Intel_CapTest,
        Intel_ThermalThrottle,
        Percent_Float_Raw2_Raw2
    }


    /// <summary>
    /// Get attribute raw value as human-readable text.
    /// </summary>
    public string? GetRawHumanText(bool isTemperatureInFahrenheit = false)
    {
        // isTemperatureInFahrenheit only affects the two temperature formats. An exception inside
        // any decoder is logged at debug level and turns the result into null, so null means
        // decoding failed, never that the format is unknown.
        try
        {
            switch (_meaningValue.Format)
            {
                // The six raw bytes as separate decimals, with Reserved in parentheses.
                case RawHumanFormats.Raw1:
                    return $"{_nativeValue.Raw[0]}, {_nativeValue.Raw[1]}, {_nativeValue.Raw[2]}, {_nativeValue.Raw[3]}, {_nativeValue.Raw[4]}, {_nativeValue.Raw[5]}, ({_nativeValue.Reserved})";

                // Three 16-bit words read from raw offsets 0, 2 and 4, followed by Reserved in
                // parentheses.
                case RawHumanFormats.Raw2:
                    return $"{Memory.Ptr.GetUShortAt(_nativeValue.Raw, 0)}, {Memory.Ptr.GetUShortAt(_nativeValue.Raw, 2)}, {Memory.Ptr.GetUShortAt(_nativeValue.Raw, 4)}, ({_nativeValue.Reserved})";

                // Two 16-bit words from offsets 0 and 2, then raw bytes 4 and 5 in parentheses;
                // Reserved is not shown.
                case RawHumanFormats.Raw2_2_1_1:
                {
                    var word0 = Memory.Ptr.GetUShortAt(_nativeValue.Raw, 0).ToString();
                    var word1 = Memory.Ptr.GetUShortAt(_nativeValue.Raw, 2).ToString();
                    var byte4 = _nativeValue.Raw[4];
                    var byte5 = _nativeValue.Raw[5];
                    return word0 + ", " + word1 + ", (" + byte4 + ", " + byte5 + ")";
                }
                
                // Default shares the Raw6 output: the six raw bytes as one decimal integer.
                case RawHumanFormats.Default:
                case RawHumanFormats.Raw6:
                    return Raw6Value.ToString();

                case RawHumanFormats.Raw8:
                {
                    // Builds the same eight-byte layout as Raw8Value but reads it through
                    // Memory.Ptr.GetULongAt rather than the cached property.
                    var rawBytes8 = new byte[8];

                    rawBytes8[0] = _nativeValue.Value;
                    rawBytes8[1] = _nativeValue.Minimum;

                    Buffer.BlockCopy(_nativeValue.Raw, 0, rawBytes8, 2, 6);

                    return Memory.Ptr.GetULongAt(rawBytes8, 0).ToString();
                }

                // The low 16 bits are minutes; bits 16-23 are appended in parentheses only when
                // non-zero. Example: Raw6 0x0200F0 gives 240 minutes as human text followed by
                // (2).
                case RawHumanFormats.Minutes:
                {
                    var lowMinutes = (Raw6Value & 0xFFFF);
                    var highMinutes = (Raw6Value & 0xFF0000) >> 16;

                    if (highMinutes == 0)
                        return Str.ToHumanTimespan(TimeSpan.FromMinutes(lowMinutes));

                    return Str.ToHumanTimespan(TimeSpan.FromMinutes(lowMinutes)) + " (" + highMinutes + ")";
                }

                case RawHumanFormats.Seconds:
                {
                    //normally attribute [9]

                    return Str.ToHumanTimespan(TimeSpan.FromSeconds(Raw6Value));
                }

                // Counts 30-second units and prints with TimeSpan's default format instead of
                // Str.ToHumanTimespan; 120 units are 3600 seconds and print as 01:00:00.
                case RawHumanFormats._30Seconds:
                {
                    //normally attribute [10]

                    return TimeSpan.FromSeconds(Raw6Value * 30).ToString();
                }

                // Raw7Value splits into hours in bytes 0-3 and milliseconds in bytes 4-6, which
                // are raw bytes 4 and 5 plus Reserved. Both parts are summed into one TimeSpan
                // before formatting, so 1000 hours and 500 ms print as a single duration.
                case RawHumanFormats.Hours4Milliseconds3:
                {
                    var hours = Raw7Value & 0xFFFFffff;
                    var milliseconds = Raw7Value >> 32;

                    return Str.ToHumanTimespan(TimeSpan.FromHours(hours) + TimeSpan.FromMilliseconds(milliseconds));
                }

                // The current temperature is the low word, the minimum is byte 2, and bytes 3 and
                // 4 are two candidate maxima.
                case RawHumanFormats.TemperatureCWithMinMax:
                {
                    var cur = (Raw6Value & 0xFFFF);
                    var min = Raw6Value >> 16 & 0xFF;
                    var max = Raw6Value >> 24 & 0xFF;
                    var max2 = (Raw6Value >> 32) & 0xFF;

                    // Uses the larger of the two maxima, then swaps min and max if they are
                    // reversed, so the range check below always sees an ordered pair.
                    var maxTemp = Math.Max(max, max2);

                    if (maxTemp < min)
                        (maxTemp, min) = (min, maxTemp);

                    // Example: raw 23 00 14 32 00 00 gives current 35, min 20 and max 50; 35 lies
                    // in range, so the text shows all three temperatures.
                    if (min <= cur && maxTemp >= cur)
                    {
                        return ((double) cur).ToTemperatureText(isTemperatureInFahrenheit, true) +
                               $" (Min {((double) min).ToTemperatureText(isTemperatureInFahrenheit, true)}/Max {((double) maxTemp).ToTemperatureText(isTemperatureInFahrenheit, true)})";
                    }

                    // The current value is outside the recorded range, so the min/max labels are
                    // dropped. Bytes 2-5 are printed raw when any of them is non-zero; otherwise
                    // only the current temperature is printed.
                    if (_nativeValue.Raw[2] > 0 || _nativeValue.Raw[3] > 0 || _nativeValue.Raw[4] > 0 || _nativeValue.Raw[5] > 0)
                    {
                        return ((double) cur).ToTemperatureText(isTemperatureInFahrenheit, true) + $" ({_nativeValue.Raw[2]}, {_nativeValue.Raw[3]}, {_nativeValue.Raw[4]}, {_nativeValue.Raw[5]})";
                    }

                    return ((double) cur).ToTemperatureText(isTemperatureInFahrenheit, true) ?? "";
                }

                // The low 16 bits are tenths of a degree: 355 becomes 35.5 before the unit
                // conversion.
                case RawHumanFormats.TemperatureC_x10:
                {
                    var cur = (double) (Raw6Value & 0xFFFF) / 10;

                    return cur.ToTemperatureText(isTemperatureInFahrenheit, true);
                }

                // Up to three 16-bit counters. The first always prints, and the second and third
                // are appended only when non-zero, so the counters 5, 0, 7 print as "5, 7".
                case RawHumanFormats.Raw2_n3: //SoftErrorsUncorr:
                {
                    var ret = "";

                    ulong num = (Raw6Value & 0xFFFF);
                    ret += num.ToString();

                    num = (ulong) ((Raw6Value >> 16) & 0xFFFF);
                    if (num != 0UL)
                        ret = ret + ", " + num;

                    num = (ulong) ((Raw6Value >> 32) & 0xFFFF);
                    if (num != 0UL)
                        ret = ret + ", " + num;

                    return ret;
                }

                // The low word is the maximum and the next word is the average, both in
                // milliseconds. The output shows both when both are set, otherwise whichever one
                // is non-zero. With both zero it returns the whole Raw6 value in decimal.
                case RawHumanFormats.Ms2AvgMs2: //MsRead2AvgReadMs:
                {
                    var max = Raw6Value & 0xFFFF;
                    var avg = (Raw6Value >> 16) & 0xFFFF;

                    if (max > 0 && avg != 0)
                        return max + "ms (" + avg + "ms Average)";

                    if (avg != 0)
                        return avg + "ms Average";

                    if (max != 0)
                        return max + "ms";

                    return Raw6Value.ToString();
                }

                // Unloads sit in the low three bytes and loads in the upper three, yet loads print
                // first.
                case RawHumanFormats.Load3Unload3: //TheoUnload:
                {
                    var unloads = Raw6Value & 0xFFFFFF;
                    var loads = (Raw6Value >> 24) & 0xFFFFFF;

                    return loads + " Load / " + unloads + " Unload";
                }

                // The correctable count comes from Raw7 bytes 0-2 and the total from bytes 3-6,
                // and the percentage is total divided by correctable times 100. Correctable 200
                // and total 1 give 0.5, printed as 0.5% (1 / 200). A result above 0 but below 0.01
                // prints as < 0.01%. A correctable count of 0 skips the division and prints Raw7
                // in decimal.
                case RawHumanFormats.ErrCount3ErrTotal4: //TheoECC
                {
                    ulong corr = (Raw7Value & 0xffffff); // 3 bytes
                    ulong total = (Raw7Value >> 24) & 0xffffffff; // ignores 1 byte

                    if (corr != 0)
                    {
                        var ratio = ((double) total / corr) * 100;
                        if (ratio >= 0.01)
                            return ratio.ToString("0.0#") + "% (" + total + " / " + corr + ")";

                        if (ratio > 0)
                            return "< 0.01% (" + total + " / " + corr + ")";

                        return "0% (" + total + " / " + corr + ")";
                    }

                    return Raw7Value.ToString();
                }

                // Percentage scaled by 1024: 92160 prints as 90.0%.
                case RawHumanFormats.Percent_x1024:
                {
                    return ((double) Raw6Value / 1024).ToString("0.0") + "%";
                }

                case RawHumanFormats.Percent:
                {
                    return Raw6Value.ToString("0") + "%";
                }

                // Uses Raw8Value, whose two lowest bytes are Value and Minimum rather than raw
                // bytes.
                case RawHumanFormats.Percent_Raw8:
                {
                    return Raw8Value.ToString("0") + "%";
                }

                // Maximum in the low three bytes, average in the upper three.
                case RawHumanFormats.Avg3Max3: //MaxAvgDelay:
                {
                    ulong max = (Raw6Value & 0xFFFFFF);
                    ulong average = (Raw6Value >> 24) & 0xFFFFFF;

                    return average + " Average / " + max + " Maximum";
                }

                // System count in the low three bytes, good count in the upper three.
                case RawHumanFormats.Good3System3: //TheoLifetime:
                {
                    var system = Raw6Value & 0xFFFFFF;
                    var live = (Raw6Value >> 24) & 0xFFFFFF;

                    return live + " Good / " + system + " System";
                }

                // Only the low 24 bits count as hours; raw bytes 3-5 are ignored here.
                case RawHumanFormats.Hours: //HoursActive:
                {
                    ulong time = (Raw6Value & 0xffffff); // 24 bits

                    return Str.ToHumanTimespan(TimeSpan.FromHours(time));
                }

                // Any non-zero value is true and shows the number; only zero is false.
                case RawHumanFormats.Bool_0False:
                {
                    return Raw6Value != 0 ? "True (" + Raw6Value + ")" : "False";
                }

                case RawHumanFormats.Hours_Raw8: //LongTermCounter:
                {
                    return Str.ToHumanTimespan(TimeSpan.FromHours(Raw8Value));
                }

                // Each unit is one MiB (0x400 * 0x400 bytes). The product is computed in ulong,
                // and the text shows the exact byte count with group separators followed by the
                // ToHumanSize form.
                case RawHumanFormats.MB1:
                {
                    var val = Raw6Value * 0x400 * 0x400;
                    return val.ToString("#,0") + " B (" + val.ToHumanSize() + ")";
                }

                // 32 MiB per unit: 100 units give 3,355,443,200 B.
                case RawHumanFormats.MB32:
                {
                    var val = Raw6Value * 32 * 0x400 * 0x400;
                    return val.ToString("#,0") + " B (" + val.ToHumanSize() + ")";
                }

                case RawHumanFormats.Bytes:
                {
                    var val = Raw6Value;
                    return val.ToString("#,0") + " B (" + val.ToHumanSize() + ")";
                }

                // One GiB per unit.
                case RawHumanFormats.GB1:
                {
                    var val = Raw6Value * 0x400 * 0x400 * 0x400;
                    return val.ToString("#,0") + " B (" + val.ToHumanSize() + ")";
                }
                
                // 64 GiB per unit.
                case RawHumanFormats.GB64:
                {
                    var val = Raw6Value * 0x400 * 0x400 * 0x400 * 64;
                    return val.ToString("#,0") + " B (" + val.ToHumanSize() + ")";
                }

                // The halt count comes from Minimum. The flash id is Raw7Value printed as 14 hex
                // digits, one pair per byte of the seven-byte view.
                case RawHumanFormats.JM_FlashId: //JM_FlashId = 0x9D,
                {
                    var id = Raw7Value;
                    return $"Halt: {_nativeValue.Minimum}, Flash ID: 0x{id:X14}";
                }

                case RawHumanFormats.JM_FirmwareVersion: //= 0x9E
                {
                    // Each byte is cast to a char, so the fields must be ASCII digits. Minimum and
                    // Raw[0] give the year after the "20" prefix, Raw[1..2] give the month, and
                    // Raw[3..4] give the day.
                    string year = "20" + (char)_nativeValue.Minimum + (char)_nativeValue.Raw[0];
                    string month = ((char)_nativeValue.Raw[1]).ToString() + (char)_nativeValue.Raw[2];
                    string day = ((char)_nativeValue.Raw[3]).ToString() + (char)_nativeValue.Raw[4];

                    byte channel = _nativeValue.Raw[5];
                    byte bank = _nativeValue.Reserved;

                    // A null provider makes TryParseExact use the current culture, and non-digit
                    // or out-of-range parts fail the parse and yield Unknown Date. The channel
                    // (Raw[5]) and bank (Reserved) print either way, and a parsed date uses the
                    // current culture's short date pattern.
                    if (DateTime.TryParseExact(year + '-' + month + '-' + day, "yyyy-MM-dd", provider: null, DateTimeStyles.None, out DateTime date))
                        return $"{date:d} (Channels: 0x{channel:X2}, Banks: 0x{bank:X2})";
                    else
                        return $"Unknown Date (Channels: 0x{channel:X2}, Banks: 0x{bank:X2})";
                }

                case RawHumanFormats.JM_EccFailRecord: //= 0xE1,
                {
                    var failNumber = _nativeValue.Minimum.ToString();
                    // Row is Raw[0..2] read big-endian: the bytes go in reverse into a
                    // little-endian buffer with a zero top byte, so 01 02 03 gives 0x010203. The
                    // fail number comes from Minimum, and channel and bank come from Raw[3] and
                    // Raw[4].
                    var bytes = new byte[4];
                    bytes[2] = _nativeValue.Raw[0];
                    bytes[1] = _nativeValue.Raw[1];
                    bytes[0] = _nativeValue.Raw[2];

                    var row = BinaryPrimitives.ReadUInt32LittleEndian(bytes);

                    var channel = _nativeValue.Raw[3].ToString();
                    var bank = _nativeValue.Raw[4].ToString();

                    return $"Fail #: {failNumber}, Row: 0x{row:X6}, Channel: {channel}, Bank: {bank}";
                }

                // Two 24-bit big-endian counters built the same way as the row above: the average
                // from Minimum, Raw[0] and Raw[1], and the maximum from Raw[2..4].
                case RawHumanFormats.JM_EraseCount: //= 0xE2,
                {
                    byte[] tmp = new byte[4];

                    tmp[2] = _nativeValue.Minimum;
                    tmp[1] = _nativeValue.Raw[0];
                    tmp[0] = _nativeValue.Raw[1];
                    var fAvg = BinaryPrimitives.ReadUInt32LittleEndian(tmp);

                    tmp = new byte[4];
                    tmp[2] = _nativeValue.Raw[2];
                    tmp[1] = _nativeValue.Raw[3];
                    tmp[0] = _nativeValue.Raw[4];
                    var fMax = BinaryPrimitives.ReadUInt32LittleEndian(tmp);

                    return fAvg.ToString("#,0") + " / " + fMax.ToString("#,0") + " (Average / Max)";
                }
                
                // Good blocks are a 24-bit big-endian value from Minimum, Raw[0] and Raw[1].
                // System blocks use only Raw[2] and Raw[3] as a 16-bit big-endian value, because
                // the top byte is forced to zero.
                case RawHumanFormats.JM_BlockCount: //= 0xE3,
                {
                    byte[] tmp = new byte[4];
                    tmp[2] = _nativeValue.Minimum;
                    tmp[1] = _nativeValue.Raw[0];
                    tmp[0] = _nativeValue.Raw[1];
                    var Good = BinaryPrimitives.ReadUInt32LittleEndian(tmp);

                    tmp = new byte[4];
                    tmp[2] = (byte) (0);
                    tmp[1] = _nativeValue.Raw[2];
                    tmp[0] = _nativeValue.Raw[3];
                    var System = BinaryPrimitives.ReadUInt32LittleEndian(tmp);

                    return Good.ToString("#,0") + " / " + System.ToString("#,0") + " (Good / System)";
                }

                case RawHumanFormats.SSS_MinimumSpares: //= 0xAA,
                {
                    var tmp = new byte[8];
                    tmp[0] = _nativeValue.Raw[5];
                    tmp[1] = _nativeValue.Raw[4];
                    tmp[2] = _nativeValue.Raw[3];
                    tmp[3] = _nativeValue.Raw[2];
                    tmp[4] = _nativeValue.Raw[1];

                    // Only the first four buffer bytes are read, so the result is Raw[2..5] taken
                    // as a big-endian 32-bit value: 00 00 01 00 there gives 256.
                    var spares = BinaryPrimitives.ReadUInt32LittleEndian(tmp);

                    return spares.ToString();
                }

                // Shows the Value byte as the percentage. The label depends only on Raw[0]: zero
                // means based on writes, non-zero means based on spare blocks.
                case RawHumanFormats.Percent_Value_Sandforce: //= 0xE7,
                {
                    var bWorn = !(_nativeValue.Raw[0] > 0);
                    return _nativeValue.Value.ToString("0") + "% (" + (bWorn ? "based on writes" : "based on spare blocks left") + ")";
                }

                // 512 bytes per unit: 2048 units give 1,048,576 B.
                case RawHumanFormats.B512: //= 0xE9
                {
                    var v = Raw6Value * 512;

                    return v.ToString("#,0") + " B (" + v.ToHumanSize() + ")";
                }

                // The same 512-byte unit applied to Raw8Value.
                case RawHumanFormats.B512_Raw8: //= 0xF1
                {
                    var v = Raw8Value * 512;

                    return v.ToString("#,0") + " B (" + v.ToHumanSize() + ")";
                }

                // The Value byte printed directly as a percentage.
                case RawHumanFormats.Percent_Value:
                    return _nativeValue.Value.ToString("0") + "%";

                case RawHumanFormats.Percent_Value_200_to_100:
                {
                    // Computed as an int, so Value 180 prints 80% and a Value under 100 prints a
                    // negative percentage.
                    var percentage = _nativeValue.Value - 100;
                    return percentage.ToString("0") + "%";
                }
                
                // Three 16-bit fields: discharge time in microseconds, minutes since the last test
                // (shown as a TimeSpan), and the number of tests.
                case RawHumanFormats.Intel_CapTest:
                {
                    var dischargeTimeUsec = Raw6Value & 0xFFFF;
                    var lastCapMinutesAgo = (Raw6Value >> 16) & 0xFFFF;
                    var totalCapTests = (Raw6Value >> 32) & 0xFFFF;

                    return $"Discharge: {dischargeTimeUsec:#,0} µS ({TimeSpan.FromMinutes(lastCapMinutesAgo)} ago) Tests: {totalCapTests:#,0}";
                }

                // The low byte is the throttle percentage and the next four bytes are the total
                // count.
                case RawHumanFormats.Intel_ThermalThrottle: //= 0xEA
                {
                    var percentThrottle = Raw6Value & 0xff;
                    var totalThrottleCount = (Raw6Value >> 8) & 0xffffffff;

                    return $"Throttling: {percentThrottle}% (Total count: {totalThrottleCount:#,0})";
                }
                
                case RawHumanFormats.Percent_Float_Raw2_Raw2:
                {
                    var wholePart = (Raw6Value >> 16) & 0xffff; //# whole part
                    var hundredths = Raw6Value & 0xffff; //# decimal part
                    // The whole part comes from bits 16-31 and the hundredths from the low word,
                    // so 98 and 5 print as 98.05%. The :00 format pads to two digits but does not
                    // cap, so a low word of 100 or more prints all its digits.
                    return $"{wholePart:0}.{hundredths:00}%";
                }
            }

            // Formats without a case end here and return the RawHex dump.
            return "0x" + RawHex;
        }
        catch (Exception ex)
        {
            // After logging, control leaves the catch and reaches the null return below.
            Logger.Debug(ex, "Failed to compute human-readable text for SMART attribute ID {AttributeID}.", _nativeValue.ID);
        }

        return null;
    }


    /// <summary>
    /// Selects the rule in HasWarning and the message in GetWarningHumanText; None and
    /// IgnoreThreshold have no case in either, so they never warn and have no text.
    /// </summary>
    public enum WarningTypes
    {
        None,
        CalibrationRetryCount,
        CurrentPendingSectorCount,
        ReallocatedSectorCount,
        ReallocationEvenCount,
        SpinRetryCount,
        UncorrectableSectorCount,
        SoftReadErrorRate,
        SsdLifePercent_x1024,
        SsdLifePercentRemaining_Raw8,
        SsdBadBlockFullFlag,
        SsdReadFailureBlockCount,
        SsdWriteFailureBlockCount,
        SsdEraseFailureBlockCount,
        SsdLifePercentUsed,
        FreeFallCount,
        SsdSpareRemainingPercent,
        SsdLifePercentRemaining_Value,
        IgnoreThreshold,
        LoadCycleCount,
        SsdLifePercentRemaining_Raw6,
        PowerOnTime,
        SsdLifePercentRemaining_Value_200_to_100
    }

    /// <summary>
    /// Outcome of HasWarning. ExceededMeaningLimit is set only when a load-cycle count passes the
    /// drive-specific limit in Meanings, never for the built-in default.
    /// </summary>
    public class HasWarningResult
    {
        public bool Result { get; set; }

        public bool ExceededMeaningLimit { get; set; }


        public HasWarningResult(bool result)
        {
            Result = result;
        }

        public HasWarningResult(bool result, bool exceededMeaningLimit)
        {
            Result = result;
            ExceededMeaningLimit = exceededMeaningLimit;
        }
    }


    /// <summary>
    /// True exactly when GetMeaningLimitNormalizedValue returns a number: a load-cycle warning with
    /// MaximumLoadUnloadCycles set, or a power-on-time warning with MtbfHours set.
    /// </summary>
    public bool HasMeaningLimits
    {
        get
        {
            switch (_meaningValue.Warning)
            {
                case WarningTypes.LoadCycleCount:
                    if (_meaningValue.Meanings.MaximumLoadUnloadCycles != null)
                        return true;
                    break;

                case WarningTypes.PowerOnTime:
                    if (_meaningValue.Meanings.MtbfHours != null)
                        return true;
                    break;
            }

            return false;
        }
    }

    /// <summary>
    /// Whether a SMART attribute value is in "warning" level due to internal meaning. 
    /// </summary>
    /// <returns>True if a SMART attribute ID has a warning.</returns>
    public HasWarningResult HasWarning(bool overrideIgnore = false)
    {
        // Each WarningTypes case applies its own threshold to the matching integer view and can
        // only set Result to true. Types without a case, and any exception, give false.
        // overrideIgnore bypasses the ignore settings in the meaning, so callers can see the
        // underlying state.
        try
        {
            var ret = new HasWarningResult(false);

            switch (_meaningValue.Warning)
            {
                // Base reallocation warnings.
                case WarningTypes.CalibrationRetryCount:
                // These counters warn on any non-zero Raw6Value, so a single event is enough.
                case WarningTypes.CurrentPendingSectorCount:
                case WarningTypes.ReallocatedSectorCount:
                case WarningTypes.ReallocationEvenCount:
                case WarningTypes.SpinRetryCount:
                case WarningTypes.UncorrectableSectorCount:
                    if (Raw6Value != 0)
                        ret.Result = true;
                    break;
                
                case WarningTypes.SoftReadErrorRate:
                {
                    // Because Raw6Value has only 48 bits, this field is raw bytes 3-5; any
                    // non-zero value there warns.
                    var rawVal = (Raw6Value >> 24) & 0xFFFFffff; // Ignore first 3 bytes
                    if (rawVal != 0)
                        ret.Result = true;
                    break;
                }
                
                // Raw6 holds used life times 1024: 92160 gives 90 and warns, while 91136 gives 89
                // and does not.
                case WarningTypes.SsdLifePercent_x1024:
                {
                    var v = (double) Raw6Value / 1024;

                    if (v >= 90)
                        ret.Result = true;

                    break;
                }
                
                // Raw8 holds life remaining, so used life is 100 minus it; a remaining 8 gives 92
                // used, which warns.
                case WarningTypes.SsdLifePercentRemaining_Raw8:
                {
                    var v = 100 - Raw8Value;

                    if (v >= 90)
                        ret.Result = true;

                    break;
                }
                
                // Any non-zero flag value warns.
                case WarningTypes.SsdBadBlockFullFlag:
                {
                    if (Raw6Value != 0)
                        ret.Result = true;

                    break;
                }
                
                case WarningTypes.SsdReadFailureBlockCount:
                case WarningTypes.SsdWriteFailureBlockCount:
                case WarningTypes.SsdEraseFailureBlockCount:
                {
                    // The count comes from Raw6Value or Raw8Value depending on Format; any other
                    // Format never warns for these three types.
                    switch (_meaningValue.Format)
                    {
                        case RawHumanFormats.Raw6:
                            if (Raw6Value != 0)
                                ret.Result = true;
                            break;

                        case RawHumanFormats.Raw8:
                            if (Raw8Value != 0)
                                ret.Result = true;
                            break;
                    }

                    break;
                }
                
                case WarningTypes.SsdLifePercentUsed:
                {
                    // Raw6 holds life used directly; 90 or more warns.
                    var v = Raw6Value;

                    if (v >= 90)
                        ret.Result = true;

                    break;
                }

                // Any recorded free-fall event warns.
                case WarningTypes.FreeFallCount:
                {
                    if (Raw6Value != 0)
                        ret.Result = true;

                    break;
                }

                // A spare percentage of 10 or less warns, including 0.
                case WarningTypes.SsdSpareRemainingPercent:
                {
                    if (Raw6Value <= 10)
                        ret.Result = true;

                    break;
                }

                // The Value byte is treated as life remaining; 10 or less warns.
                case WarningTypes.SsdLifePercentRemaining_Value:
                {
                    if (_nativeValue.Value <= 10)
                        ret.Result = true;

                    break;
                }

                case WarningTypes.LoadCycleCount:
                    // The limit from Meanings is used only when it is present and positive; Raw6
                    // above it warns and sets ExceededMeaningLimit. Example: limit 300000 and raw
                    // 300001 warn with the flag. Without a usable limit, the fixed threshold of
                    // 600000 applies and the flag stays false.
                    if (_meaningValue.Meanings.MaximumLoadUnloadCycles != null && _meaningValue.Meanings.MaximumLoadUnloadCycles > 0)
                    {
                        if (Raw6Value > (uint) _meaningValue.Meanings.MaximumLoadUnloadCycles)
                        {
                            ret.Result = true;
                            ret.ExceededMeaningLimit = true;
                        }
                    }
                    else
                    {
                        if (Raw6Value > 600000)
                            ret.Result = true;
                    }

                    break;

                // Raw6 holds life remaining, so 100 minus it is life used; 90 or more used warns.
                case WarningTypes.SsdLifePercentRemaining_Raw6:
                {
                    var v = 100 - Raw6Value;

                    if (v >= 90)
                        ret.Result = true;

                    break;
                }

                // Runs only when Meanings has an MTBF. The normalized power-on time is in
                // milliseconds, so the MTBF hours are converted the same way: 50000 hours is
                // 180,000,000,000 ms. A null normalized value, as for a Format with no case there,
                // never warns.
                case WarningTypes.PowerOnTime:
                    if (_meaningValue.Meanings.MtbfHours != null)
                    {
                        var rawTime = GetAttributeTypeNormalizedValue();

                        if (rawTime != null && rawTime > TimeSpan.FromHours((double) _meaningValue.Meanings.MtbfHours).TotalMilliseconds)
                            ret.Result = true;
                    }

                    break;

                // Treats the Value byte minus 100 as life remaining. Example: 180 means 80
                // remaining and 20 used, which does not warn.
                case WarningTypes.SsdLifePercentRemaining_Value_200_to_100:
                {
                    var v = 100 - (_nativeValue.Value - 100d);

                    if (v >= 90)
                        ret.Result = true;

                    break;
                }
            }

            // Ignore handling runs only after a positive result. IgnoreWarning with an empty
            // IgnoreWarningValue suppresses every warning. With a value set, only a warning whose
            // GetWarningValue formats to exactly that invariant-culture string is hidden: an
            // ignore value of 8 hides a count of 8, but a count of 9 warns again.
            if (ret.Result && !overrideIgnore)
            {
                if (_meaningValue.IgnoreWarning)
                {
                    if (string.IsNullOrEmpty(_meaningValue.IgnoreWarningValue))
                        return new HasWarningResult(false);

                    // A suppressed result is a fresh object, so ExceededMeaningLimit is false as
                    // well.
                    if (_meaningValue.IgnoreWarningValue == GetWarningValue().ToString(CultureInfo.InvariantCulture))
                        return new HasWarningResult(false);
                }
            }


            return ret;
        }
        catch (Exception ex)
        {
            // Any failure is logged and treated as no warning.
            Logger.Debug(ex, "Failed to determine if SMART attribute ID {AttributeID} has a warning.", _nativeValue.ID);
        }

        return new HasWarningResult(false);
    }


    /// <summary>
    /// Gets human-text for the meaning of a SMART attribute's "warning" status (why it's in "warning").
    /// </summary>
    /// <returns></returns>
    public string? GetWarningHumanText()
    {
        // Returns a message only for warning types with a case; the others fall out of the switch
        // to null, and exceptions are logged as warnings and also give null. HasWarning is not
        // consulted here, so the text can describe a value that is not currently warning.
        try
        {
            switch (_meaningValue.Warning)
            {
                // Base reallocation warnings.
                case WarningTypes.SpinRetryCount:
                    // The plural form is used only when the count exceeds 1, so 0 and 1 both take
                    // the singular.
                    return
                        $"The hard disk had to retry its spin-up operation {Raw6Value} time{(Raw6Value > 1 ? "s" : "")} after the first attempt failed. A hard disk will retry a spin-up operation when it can't reach its fully operational speed on the first attempt. This can indicate motor or bearings trouble. It can also be caused by a bad power supply.";

                case WarningTypes.CalibrationRetryCount:
                    return
                        $"The hard disk had to retry calibration {Raw6Value} time{(Raw6Value > 1 ? "s" : "")} after the first attempt failed. Drives calibrate when they are powered up and can re-calibrate to account for changes in temperature or when they are having trouble reading data from the platters.";

                case WarningTypes.CurrentPendingSectorCount:
                    return $"There {(Raw6Value > 1 ? "are" : "is")} currently {Raw6Value} unstable sector{(Raw6Value > 1 ? "s" : "")} on the disk. An unstable sector is a sector that can't be read. The drive will automatically swap the bad sector for a good one whenever new data is written to it, however, the original data may be lost.";

                case WarningTypes.ReallocatedSectorCount:
                    return $"There {(Raw6Value > 1 ? "are" : "is")} currently {Raw6Value} reallocated sector{(Raw6Value > 1 ? "s" : "")} on the disk. A reallocated sector is created when a sector cannot be read or written to. In such a case, the next time the sector is written to it is swapped in for a good one from the spare sector pool. Having reallocated sectors may decrease drive performance and may indicate drive trouble.";

                case WarningTypes.ReallocationEvenCount:
                    return $"There {(Raw6Value > 1 ? "were" : "was")} {Raw6Value} sector reallocation attempt{(Raw6Value > 1 ? "s" : "")} on the disk. Both successful and unsuccessful attempts are counted. A reallocated sector is created when a sector cannot be read or written to. In such a case, the next time the sector is written to it is swapped in for a good one from the spare sector pool. Having reallocated sectors may decrease drive performance and may indicate drive trouble.";

                case WarningTypes.SoftReadErrorRate:
                    // The count shown is the same bytes 3-5 field that HasWarning tests.
                    return $"There {(Raw6Value > 1 ? "were" : "was")} {(Raw6Value >> 24 & 0xFFFFffff)} read error{(Raw6Value > 1 ? "s" : "")} reported to the operating system. Read errors can happen because of trouble with the drive.";

                case WarningTypes.UncorrectableSectorCount:
                    return $"There {(Raw6Value > 1 ? "are" : "is")} currently {Raw6Value} uncorrectable sector{(Raw6Value > 1 ? "s" : "")} on the drive. An uncorrectable sector is counted when the drive cannot read or write to a sector. This may indicate drive trouble.";

                case WarningTypes.SsdLifePercent_x1024:
                {
                    // Turns used-times-1024 into remaining life, floored at 0; a remaining life of
                    // 0 selects the past-life message. Example: Raw6 97280 gives 5% left.
                    var v = Math.Max(100 - (double) Raw6Value / 1024, 0);

                    if (v > 0)
                        return $"There is only {v:0.0#}% life left on this SSD disk. Make sure that you have a backup of all the data on it.";

                    return "This SSD disk is operating past its life expectancy. It can stop working at any time. Make sure that you have a backup of all the data on it.";
                }

                case WarningTypes.SsdLifePercentRemaining_Raw8:
                {
                    // Raw8 is read directly as remaining life; 0 selects the past-life message.
                    var v = Raw8Value;

                    if (v != 0)
                        return $"There is only {v:0}% life left on this SSD disk. Make sure that you have a backup of all the data on it.";

                    return "This SSD disk is operating past its life expectancy. It can stop working at any time. Make sure that you have a backup of all the data on it.";
                }

                case WarningTypes.SsdBadBlockFullFlag:
                {
                    return "This SSD's bad block full flag is set. When a bad block develops on a SSD, the SSD will mark it as bad and write your data to another good block. It appears that this drive is running out of, or has run out of, spare blocks. It may be time to replace it.";
                }

                case WarningTypes.SsdReadFailureBlockCount:
                case WarningTypes.SsdWriteFailureBlockCount:
                case WarningTypes.SsdEraseFailureBlockCount:
                {
                    // The count comes from GetWarningValue, which makes the same Raw6 or Raw8
                    // choice as HasWarning. A count of 0 or less gives the generic one-or-more
                    // wording. The verb is erasing or reading for those two types and programming
                    // for the write-failure type.
                    var h = GetWarningValue();

                    if (h > 0)
                    {
                        return $"This SSD had a problem {(_meaningValue.Warning == WarningTypes.SsdEraseFailureBlockCount ? "erasing" : _meaningValue.Warning == WarningTypes.SsdReadFailureBlockCount ? "reading" : "programming (or writing)")} {h:0} block{(h > 1 ? "s" : "")}.";
                    }

                    return "This SSD had a problem " +
                           (_meaningValue.Warning == WarningTypes.SsdEraseFailureBlockCount ? "erasing" : _meaningValue.Warning == WarningTypes.SsdReadFailureBlockCount ? "reading" : "programming (or writing)") +
                           " one or more blocks.";
                }

                case WarningTypes.SsdLifePercentUsed:
                {
                    // Raw6 is life used; remaining life is 100 minus it, floored at 0, and 0
                    // selects the past-life message.
                    var v = Math.Max(100 - (double) Raw6Value, 0);

                    if (v > 0)
                        return $"There is only {v:0.0#}% life left on this SSD disk. Make sure that you have a backup of all the data on it.";

                    return "This SSD disk is operating past its life expectancy. It can stop working at any time. Make sure that you have a backup of all the data on it.";
                }
                
                case WarningTypes.FreeFallCount:
                {
                    return $"The drive's internal free fall protection mechanism was triggered {Raw6Value} time{(Raw6Value > 1 ? "s" : "")}. The drive may have been dropped in the past.";
                }

                case WarningTypes.SsdSpareRemainingPercent:
                {
                    // Shows Raw6 as the spare percentage that HasWarning compared with 10.
                    var v = Raw6Value;
                    return $"The number of spare blocks remaining on this SSD is low ({v}%). You should prepare to replace the drive.";
                }

                case WarningTypes.SsdLifePercentRemaining_Value:
                {
                    // Value is capped at 100, so a byte above 100 never claims more than 100%
                    // left; 0 selects the past-life message.
                    var v = Math.Min(_nativeValue.Value, (byte)100);

                    if (v > 0)
                        return $"There is only {v:0}% of life left in this SSD disk. Make sure that you have a backup of all the data on it.";

                    return "This SSD disk is operating past its life expectancy. It can stop working at any time. Make sure that you have a backup of all the data on it.";
                }

                case WarningTypes.LoadCycleCount:
                {
                    // Falls back to 600000 when no limit is configured, matching HasWarning's
                    // default; both numbers print with group separators.
                    var limit = _meaningValue.Meanings.MaximumLoadUnloadCycles ?? 600000;

                    return
                        $"The head of this hard drive has parked {Raw6Value:#,0} times. After {limit:#,0} parking cycles the drive may be in danger of developing problems. Drives normally park their head when they are powered down and activate their head when they are powered back up. Excessive head parking can be caused by overzealous power management settings either in the Operating System or in the hard drive's firmware.";
                }

                case WarningTypes.SsdLifePercentRemaining_Raw6:
                {
                    // Raw6 is remaining life, matching the 100-minus step in HasWarning; 0 selects
                    // the past-life message.
                    var v = Raw6Value;

                    if (v != 0)
                        return $"There is only {v:0}% life left on this SSD disk. Make sure that you have a backup of all the data on it.";

                    return "This SSD disk is operating past its life expectancy. It can stop working at any time. Make sure that you have a backup of all of the data on it.";
                }

                case WarningTypes.PowerOnTime:
                {
                    // Prints the normalized power-on time, which is in milliseconds, as human
                    // text; without a normalized value it uses a fixed sentence.
                    var rawTime = GetAttributeTypeNormalizedValue();

                    if (rawTime != null)
                        return "This disk has been operating for " + Str.ToHumanTimespan(TimeSpan.FromMilliseconds((double) rawTime)) + ". This exceeds its published MTBF and it's at risk of failing. Make sure that you have a backup of all the data on it.";

                    return "This disk has been operating for longer than its published MTFB. It is at risk of failing. Make sure that you have a backup of all the data on it.";
                }

                case WarningTypes.SsdLifePercentRemaining_Value_200_to_100:
                {
                    // Life left is Value minus 100, matching GetWarningValue: 180 prints 80% left,
                    // and a Value of 100 or below selects the past-life message.
                    var v = _nativeValue.Value - 100d;

                    if (v > 0)
                        return $"There is only {v:0}% life left on this SSD disk. Make sure that you have a backup of all of the data on it.";

                    return "This SSD disk is operating past its life expectancy. It can stop working at any time. Make sure that you have a backup of your data.";
                }
            }
        }
        catch (Exception ex)
        {
            Log.Warning(ex, "Failed to get warning human text for SMART attribute ID {AttributeID}.", _nativeValue.ID);
        }

        return null;
    }


    /// <summary>
    /// What is the raw value of a SMART attribute with a "warning".
    /// </summary>
    /// <returns>The value of the attribute that caused the warning.</returns>
    public double GetWarningValue()
    {
        // Returns the figure a warning refers to. HasWarning compares its invariant-culture string
        // with IgnoreWarningValue, so changing what this returns changes which ignored warnings
        // stay hidden. Life-percent types return remaining life; other types return the raw count.
        // No exceptions are caught here.
        switch (_meaningValue.Warning)
        {
            case WarningTypes.SsdLifePercent_x1024:
            {
                // Used life times 1024 becomes remaining life, floored at 0: Raw6 92160 returns
                // 10.
                var v = Math.Max(100 - (double) Raw6Value / 1024, 0);
                return v;
            }

            case WarningTypes.SsdLifePercentRemaining_Raw8:
            {
                return Raw8Value;
            }

            // The Value byte itself, read as remaining life.
            case WarningTypes.SsdLifePercentRemaining_Value:
                return _nativeValue.Value;

            case WarningTypes.SsdLifePercentRemaining_Value_200_to_100:
                // Value minus 100 as a double: 180 returns 80.
                return _nativeValue.Value - 100d;

            case WarningTypes.SsdReadFailureBlockCount:
            case WarningTypes.SsdWriteFailureBlockCount:
            case WarningTypes.SsdEraseFailureBlockCount:
                // Raw8Value only for the Raw8 Format; any other Format uses Raw6Value.
                switch (_meaningValue.Format)
                {
                    case RawHumanFormats.Raw8:
                        return Raw8Value;

                    default:
                        return Raw6Value;
                }

            // Every other type, None included, returns Raw6Value.
            default:
                return (double) Raw6Value;
        }
    }


    /// <summary>
    /// Get the value of a SMART attribute, after it's been converted to it's proper value type. 
    /// </summary>
    /// <returns>Returns the value of the SMART attribute, precisely to its known format.</returns>
    public double? GetAttributeTypeNormalizedValue()
    {
        // Converts the value to one unit per AttributeType: temperatures in degrees, power-on
        // times in milliseconds, reads and writes in bytes, SSD life in percent and load cycles as
        // a plain count. A type and Format pair without a case leaves the inner switch and returns
        // null, as do unlisted types and any exception.
        try
        {
            switch (_meaningValue.AttributeType)
            {
                case AttributeTypes.DiskTemperature:
                    switch (_meaningValue.Format)
                    {
                        // Temperatures
                        case RawHumanFormats.TemperatureCWithMinMax:
                        {
                            // This is the current temperature in the low 16 bits.
                            var currentTemp = Raw6Value & 0xFFFF;
                            return currentTemp;
                        }

                        case RawHumanFormats.TemperatureC_x10:
                        {
                            // Tenths of a degree: 355 returns 35.5.
                            var cur = (Raw6Value & 0xFFFF);
                            return cur / 10.0;
                        }
                    }

                    break;

                case AttributeTypes.PowerOnTime:
                    switch (_meaningValue.Format)
                    {
                        // Hour-based Lifetime

                        // ATTR9Hours
                        case RawHumanFormats.Hours:
                        {
                            // Only the low three bytes are hours: 10000 hours returns
                            // 36,000,000,000 ms.
                            var val = (Raw6Value & 0x00ffffff); // 3 bytes
                            return TimeSpan.FromHours(val).TotalMilliseconds;
                        }

                        case RawHumanFormats.Hours_Raw8: //LongTermCounter:
                        {
                            return TimeSpan.FromHours(Raw8Value).TotalMilliseconds;
                        }

                        case RawHumanFormats.Hours4Milliseconds3:
                        {
                            // Same split as in GetRawHumanText: 1000 hours plus 500 ms returns
                            // 3,600,000,500.
                            var hours = Raw7Value & 0xFFFFffff;
                            var milliseconds = Raw7Value >> 32;

                            return (TimeSpan.FromHours(hours) + TimeSpan.FromMilliseconds(milliseconds)).TotalMilliseconds;
                        }

                        // Minute-based Lifetime

                        case RawHumanFormats.Minutes:
                        {
                            var lowMinutes = (Raw6Value & 0xFFFF);
                            var highMinutes = (Raw6Value & 0x00FF0000) >> 16;

                            if (highMinutes == 0)
                                return TimeSpan.FromMinutes(lowMinutes).TotalMilliseconds;

                            return TimeSpan.FromMinutes(lowMinutes).TotalMilliseconds;
                        }

                        // ATTR9Seconds
                        case RawHumanFormats.Seconds:
                        {
                            // 3600 seconds returns 3,600,000 ms.
                            return TimeSpan.FromSeconds(Raw6Value).TotalMilliseconds;
                        }

                        // 30Seconds
                        case RawHumanFormats._30Seconds:
                        {
                            // Multiplying by 30d makes the product a double before conversion, so
                            // 120 units return 3,600,000 ms.
                            return TimeSpan.FromSeconds(Raw6Value * 30d).TotalMilliseconds;
                        }
                    }

                    break;

                case AttributeTypes.Writes:
                case AttributeTypes.Reads:
                    // Byte totals use the same unit sizes as GetRawHumanText, computed in ulong
                    // and widened to double on return.
                    switch (_meaningValue.Format)
                    {
                        case RawHumanFormats.MB1:
                        {
                            ulong val = Raw6Value * 1024 * 1024;

                            return val;
                        }

                        case RawHumanFormats.MB32:
                        {
                            ulong val = Raw6Value * 32 * 1024 * 1024;

                            return val;
                        }

                        case RawHumanFormats.Bytes:
                        {
                            ulong val = Raw6Value;

                            return val;
                        }

                        case RawHumanFormats.GB1:
                        {
                            ulong val = Raw6Value * 1024 * 1024 * 1024;

                            return val;
                        }

                        case RawHumanFormats.GB64:
                        {
                            ulong val = Raw6Value * 1024 * 1024 * 1024 * 64;

                            return val;
                        }

                        case RawHumanFormats.B512: //= 0xE9
                        {
                            ulong val = Raw6Value * 512;

                            return val;
                        }

                        case RawHumanFormats.B512_Raw8: //= 0xF1
                        {
                            ulong val = Raw8Value * 512;

                            return val;
                        }
                    }

                    break;

                case AttributeTypes.SsdLifeUsed:
                case AttributeTypes.SsdLifeRemaining:
                    // Both life types share one scale: the percentage is returned as read for
                    // SsdLifeUsed and subtracted from 100 for SsdLifeRemaining. Example:
                    // Percent_Value with Value 95 returns 95 for used and 5 for remaining.
                    switch (_meaningValue.Format)
                    {
                        case RawHumanFormats.Percent:
                        {
                            double val = Raw6Value;

                            if (_meaningValue.AttributeType == AttributeTypes.SsdLifeRemaining)
                                val = 100 - val;

                            return val;
                        }

                        case RawHumanFormats.Percent_Raw8:
                        {
                            double val = Raw8Value;

                            if (_meaningValue.AttributeType == AttributeTypes.SsdLifeRemaining)
                                val = 100 - val;

                            return val;
                        }

                        case RawHumanFormats.Percent_Value_Sandforce:
                        case RawHumanFormats.Percent_Value:
                        {
                            double val = _nativeValue.Value;

                            if (_meaningValue.AttributeType == AttributeTypes.SsdLifeRemaining)
                                val = 100 - val;

                            return val;
                        }

                        case RawHumanFormats.Percent_Value_200_to_100:
                        {
                            // Subtracts 100 first, then applies the remaining flip, then floors at
                            // 0; only this format clamps. Value 180 returns 80 as used and 20 as
                            // remaining.
                            double val = _nativeValue.Value - 100;

                            if (_meaningValue.AttributeType == AttributeTypes.SsdLifeRemaining)
                                val = 100 - val;

                            if (val < 0)
                                val = 0;

                            return val;
                        }

                        case RawHumanFormats.Percent_x1024:
                        {
                            // Scaled by 1024: 92160 becomes 90 before the flip.
                            double val = (double) Raw6Value / 1024;

                            if (_meaningValue.AttributeType == AttributeTypes.SsdLifeRemaining)
                                val = 100 - val;

                            return val;
                        }

                        case RawHumanFormats.Percent_Raw6:
                        {
                            double val = Raw6Value;

                            if (_meaningValue.AttributeType == AttributeTypes.SsdLifeRemaining)
                                val = 100 - val;

                            return val;
                        }
                    }

                    break;

                case AttributeTypes.LoadCycleCount:

                    // Load cycles are normalized only for the Raw6 Format, returned as the raw
                    // count.
                    switch (_meaningValue.Format)
                    {
                        // Load/Unload Cycle Cound.
                        case RawHumanFormats.Raw6:
                            return Raw6Value;
                    }

                    break;

                // None, SsdLife and any other unlisted type have no normalized value.
                default:
                    return null;
            }
        }
        catch (OverflowException ex)
        {
            // Both handlers log at debug level and fall through to the null return.
            Log.Debug(ex, "Overflow when normalizing SMART attribute ID {AttributeID} value.", _nativeValue.ID);
        }
        catch (Exception ex)
        {
            Log.Debug(ex, "Failed to normalize SMART attribute ID {AttributeID} value.", _nativeValue.ID);
        }

        return null;
    }


    /// <summary>
    /// Returns the limit in the units of GetAttributeTypeNormalizedValue: load cycles as a count,
    /// and MTBF hours as milliseconds, so 100000 hours returns 360,000,000,000. Returns null
    /// whenever HasMeaningLimits is false.
    /// </summary>
    public double? GetMeaningLimitNormalizedValue()
    {
        switch (_meaningValue.Warning)
        {
            case WarningTypes.LoadCycleCount:
                if (_meaningValue.Meanings.MaximumLoadUnloadCycles != null)
                    return (double) _meaningValue.Meanings.MaximumLoadUnloadCycles;

                break;

            case WarningTypes.PowerOnTime:
                if (_meaningValue.Meanings.MtbfHours != null)
                    return TimeSpan.FromHours((double) _meaningValue.Meanings.MtbfHours).TotalMilliseconds;
                break;
        }

        return null;
    }
}
