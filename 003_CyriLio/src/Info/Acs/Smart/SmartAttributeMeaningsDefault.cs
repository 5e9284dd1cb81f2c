/*
 * Built-in meanings table, used whenever no SmartAttributeMeaningsBase is supplied. Names come
 * from two parallel arrays matched by index, while format, warning and attribute type come from
 * switch statements keyed on the decimal ID. IDs absent from a switch fall to its default arm, so
 * unknown attributes still get a label, only a generic one. Description, ignore-warning and
 * threshold override keep the base defaults.
 */
using System;
using System.Linq;

namespace CyriLio.Info.Acs.Smart
{
    public class SmartAttributeMeaningsDefault : SmartAttributeMeaningsBase
    {
        /// <summary>
        /// Parallel to names: the id at position i is named by names[i], so both arrays must keep
        /// the same length and order when entries are added. Some ids occur more than once, and
        /// Array.IndexOf returns the first position, so the name paired with a later duplicate is
        /// never returned.
        /// </summary>
        private static readonly byte[] ids = new byte[]
        {
            0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08, 0x09, 0x0a, 0x0b, 0x0c, 0x0d, 0xb7, 0xb8, 0xb9,
            0xba, 0xbb, 0xbc, 0xbd, 0xbe, 0xbe, 0xbf, 0xc0, 0xc1, 0xc2, 0xc3, 0xc4, 0xc5, 0xc6, 0xc7, 0xc8, 0xc8, 0xc9, 0xca, 0xcb, 0xcc, 0xcd, 0xce, 0xcf, 0xd0, 0xd1, 0xd3, 0xd4,
            0xdc, 0xdd, 0xde, 0xdf, 0xe0, 0xe1, 0xe2, 0xe3, 0xe4, 0xe6, 0xe7, 0xf0, 0xf0, 0xf1, 0xf2, 0xfa, 0xfe,
        };

        /// <summary>
        /// 61 entries, one per id above; inserting a name without its id shifts every later
        /// pairing.
        /// </summary>
        private static readonly string[] names = new string[]
        {
            "Read Error Rate",
            "Throughput Performance",
            "Spin-Up Time",
            "Start/Stop Count",
            "Reallocated Sectors Count",
            "Read Channel Margin",
            "Seek Error Rate",
            "Seek Time Performance",
            "Power-On Hours (POH)",
            "Spin Retry Count",
            "Recalibration Retries",
            "Power Cycle Count",
            "Soft Read Error Rate",
            "SATA Downshift Error Count",
            "End-to-End error",
            "Head Stability",
            "Induced Op-Vibration Detection",
            "Reported Uncorrectable Errors",
            "Command Timeout",
            "High Fly Writes",
            "Airflow Temperature (WDC)",
            "Temperature Difference from 100",
            "G-sense error rate",
            "Power-off Retract Count",
            "Load Cycle Count",
            "Temperature",
            "Hardware ECC Recovered",
            "Reallocation Event Count",
            "Current Pending Sector Count",
            "Uncorrectable Sector Count",
            "UltraDMA CRC Error Count",
            "Multi-Zone Error Rate",
            "Write Error Rate (Fujitsu)",
            "Soft Read Error Rate",
            "Data Address Mark errors",
            "Run Out Cancel",
            "Soft ECC Correction",
            "Thermal Asperity Rate (TAR)",
            "Flying Height",
            "Spin High Current",
            "Spin Buzz",
            "Offline Seek Performance",
            "Vibration During Write",
            "Shock During Write",
            "Disk Shift",
            "G-Sense Error Rate",
            "Loaded Hours",
            "Load/Unload Retry Count",
            "Load Friction",
            "Load/Unload Cycle Count",
            "Load 'In'-time",
            "Torque Amplification Count",
            "Power-Off Retract Cycle",
            "GMR Head Amplitude",
            "Temperature",
            "Head Flying Hours",
            "Transfer Error Rate (Fujitsu)",
            "Total LBAs Written",
            "Total LBAs Read",
            "Read Error Retry Rate",
            "Free Fall Protection"
        };

        protected override string GetName(int attributeId)
        {
            // In an unchecked context the byte cast keeps only the low eight bits of attributeId,
            // so a value above 255 is looked up as its remainder modulo 256.
            var idx = Array.IndexOf(ids, (byte)attributeId);

            // Any id not in the table, such as 0, yields the literal "Unknown" instead of
            // throwing.
            return idx >= 0 ? names[idx] : "Unknown";
        }

        protected override SmartVendorAttribute.RawHumanFormats GetFormat(int attributeId)
        {
            // Only the listed IDs get special raw formats; every other ID, including unknown ones,
            // is shown as Raw6.
            switch (attributeId)
            {
                case 3: return SmartVendorAttribute.RawHumanFormats.Ms2AvgMs2;
                case 5: return SmartVendorAttribute.RawHumanFormats.Raw2_n3;
                case 196: return SmartVendorAttribute.RawHumanFormats.Raw2_n3;
                case 9: return SmartVendorAttribute.RawHumanFormats.Hours;
                case 190: return SmartVendorAttribute.RawHumanFormats.TemperatureCWithMinMax;
                case 194: return SmartVendorAttribute.RawHumanFormats.TemperatureCWithMinMax;
                default: return SmartVendorAttribute.RawHumanFormats.Raw6;
            }
        }

        protected override SmartVendorAttribute.WarningTypes GetWarning(int attributeId)
        {
            // Only the listed IDs get a warning category; every other ID gets None.
            switch (attributeId)
            {
                case 5: return SmartVendorAttribute.WarningTypes.ReallocatedSectorCount;
                case 10: return SmartVendorAttribute.WarningTypes.SpinRetryCount;
                case 11: return SmartVendorAttribute.WarningTypes.CalibrationRetryCount;
                case 196: return SmartVendorAttribute.WarningTypes.ReallocationEvenCount;
                case 197: return SmartVendorAttribute.WarningTypes.CurrentPendingSectorCount;
                case 198: return SmartVendorAttribute.WarningTypes.UncorrectableSectorCount;
                case 201: return SmartVendorAttribute.WarningTypes.SoftReadErrorRate;
                case 254: return SmartVendorAttribute.WarningTypes.FreeFallCount;
                default: return SmartVendorAttribute.WarningTypes.None;
            }
        }

        protected override SmartVendorAttribute.AttributeTypes GetAttributeType(int attributeId)
        {
            // Only IDs 9, 190 and 194 get a type, so with this table GetAttributeByType can find
            // power-on time and temperature but finds nothing for SsdLife, and asking for None
            // matches the lowest-ID unmapped attribute.
            switch (attributeId)
            {
                case 9: return SmartVendorAttribute.AttributeTypes.PowerOnTime;
                case 190: return SmartVendorAttribute.AttributeTypes.DiskTemperature;
                case 194: return SmartVendorAttribute.AttributeTypes.DiskTemperature;
                default: return SmartVendorAttribute.AttributeTypes.None;
            }
        }
    }
}
