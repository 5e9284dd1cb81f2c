/*
 * Wraps a native SMART attribute block, turning its header fields into readable text and its
 * vendor attribute entries into SmartVendorAttribute objects labelled by a
 * SmartAttributeMeaningsBase. The meanings object is fixed at construction and falls back to the
 * default table. It is consulted once per entry when Attributes is first read. Type queries search
 * that cached list by each meaning's AttributeType, so their results depend on which meanings
 * implementation was supplied.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using CyriLio.Interfaces;
using static CyriLio.Smart;
using CyriLio.Util.Memory;
using BelviRo;
using static CyriLio.Info.Acs.Smart.SmartVendorAttribute;

namespace CyriLio.Info.Acs.Smart
{
    /// <summary>
    /// Drive SMART attributes
    /// </summary>
    public class SmartAttributeData
    {
        private readonly SMART_ATTRIBUTE_DATA _nativeValue;
        public SMART_ATTRIBUTE_DATA Native => _nativeValue;
        public string Details
        {
            get
            {
                var sb = new StringBuilder();

                // Details writes one line per header field, and flag fields go through
                // Str.ToHumanEnumFlags after widening to long.
                sb.AppendLine($"Version={_nativeValue.VendorVersion}");
                sb.AppendLine($"Offline data collection status={Str.ToHumanEnumFlags<OfflineDataCollectionStatusFlags>((long)_nativeValue.OfflineDataCollectionStatus)}");
                sb.AppendLine($"Vendor=0x{_nativeValue.Vendor1:X2}");
                sb.AppendLine($"Time to complete offline data collection={_nativeValue.ToCompleteOfflineDataCollection}");
                sb.AppendLine($"Vendor=0x{_nativeValue.Vendor2:X2}");
                sb.AppendLine($"Offline data collection capability={Str.ToHumanEnumFlags<OfflineDataCollectionCapabilities>((long)_nativeValue.OfflineDataCollectionCapability)}");
                sb.AppendLine($"SMART capability={Str.ToHumanEnumFlags<SmartCapabilityFlags>((long)_nativeValue.SmartCapability)}");

                sb.Append("Reserved=0x");

                // Reserved1 is written as two uppercase hex digits per byte, the same form
                // Convert.ToHexString gives Vendor3 below.
                foreach (var rev in _nativeValue.Reserved1)
                {
                    sb.Append(rev.ToString("X2"));
                }

                sb.AppendLine();

                sb.Append("Vendor3=0x");
                sb.AppendLine(Convert.ToHexString(_nativeValue.Vendor3));

                sb.AppendLine($"Checksum valid={_nativeValue.IsChecksumValid}");

                return sb.ToString();
            }
        }

        private IList<SmartVendorAttribute> _attributesValue;

        /// <summary>
        /// Attributes (may be empty)
        /// </summary>
        public IList<SmartVendorAttribute> Attributes
        {
            get
            {
                // Built lazily on first access and cached; a null VendorAttributes yields an empty
                // list rather than null.
                if (_attributesValue == null)
                {
                    _attributesValue = new List<SmartVendorAttribute>();

                    if (_nativeValue.VendorAttributes != null)
                    {
                        foreach (var smartAttribute in _nativeValue.VendorAttributes)
                        {
                            var sa = new SmartVendorAttribute(smartAttribute, SmartAttributeMeanings.GetMeaning(smartAttribute.ID));

                            _attributesValue.Add(sa);
                        }
                    }
                }

                return _attributesValue;
            }
        }

        public SmartAttributeMeaningsBase SmartAttributeMeanings { get; }

        public SmartAttributeData(SMART_ATTRIBUTE_DATA _native, SmartAttributeMeaningsBase? _attributeMeanings = null)
        {
            _nativeValue = _native;
            SmartAttributeMeanings = _attributeMeanings ?? new SmartAttributeMeaningsDefault();
        }

        public SmartVendorAttribute? GetAttributeByType(AttributeTypes theAttributeType)
        {
            AttributeTypes[] seekingAttributes =
              [
                theAttributeType,
              ];

            // SsdLife is an umbrella type: it matches either the remaining-life or the used-life
            // attribute, whichever has the lower ID.
            if (theAttributeType == AttributeTypes.SsdLife)
                seekingAttributes =
                    [
                      AttributeTypes.SsdLifeRemaining,
                      AttributeTypes.SsdLifeUsed,
                    ];

            // Sorting by ID makes the pick deterministic: if IDs 5 and 9 both match, the attribute
            // with ID 5 is returned, and no match gives null.
            return
                Attributes.
                OrderBy(a => a.Native.ID).
                FirstOrDefault(a => seekingAttributes.Contains(a.Meaning.AttributeType));
        }

        public double? GetAttributeTypeNormalizedValue(AttributeTypes theAttributeType)
        {
            var attr = GetAttributeByType(theAttributeType);

            // Null when no attribute matches; otherwise the matched attribute computes the value
            // itself.
            return attr?.GetAttributeTypeNormalizedValue();
        }
    }
}
