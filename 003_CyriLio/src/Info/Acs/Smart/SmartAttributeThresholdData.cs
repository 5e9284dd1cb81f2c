/*
 * Joins a drive's SMART attribute block with its threshold block, pairing each vendor attribute
 * with the threshold entry of the same ID. One meanings object, defaulting to
 * SmartAttributeMeaningsDefault, is shared with the wrapped SmartAttributeData and used again when
 * the pairs are built.
 */
using System.Collections.Generic;
using System.Linq;
using static CyriLio.Smart;

namespace CyriLio.Info.Acs.Smart
{
    public class SmartAttributeThresholdData
    {
        private readonly SmartAttributeData _smartAttributeDataValue;
        public SmartAttributeData SmartAttributeData => _smartAttributeDataValue;

        private readonly SmartThresholdData _smartThresholdDataValue;
        public SmartThresholdData SmartThresholdData => _smartThresholdDataValue;

        /// <summary>
        /// Create instance from native data
        /// </summary>
        /// <param name="smartAttributeData"></param>
        /// <param name="smartThresholdData"></param>
        /// <param name="attributeMeanings">Optional, specific meanings for attributes</param>
        public SmartAttributeThresholdData(SMART_ATTRIBUTE_DATA smartAttributeData, SMART_THRESHOLD_DATA smartThresholdData, SmartAttributeMeaningsBase? attributeMeanings = null)
        {
            // Assigned first because the SmartAttributeData built on the next line receives this
            // same instance.
            AttributeMeanings = attributeMeanings ?? new SmartAttributeMeaningsDefault();

            _smartAttributeDataValue = new SmartAttributeData(smartAttributeData, AttributeMeanings);
            _smartThresholdDataValue = new SmartThresholdData(smartThresholdData);
        }

        private IList<SmartAttributeThresholdPair> _attributeThresholdPairsValue;
        public IList<SmartAttributeThresholdPair> AttributeThresholdPairs
        {
            get
            {
                // Pairs are built on first read and cached, and they hold their own
                // SmartVendorAttribute objects, separate from SmartAttributeData.Attributes.
                if (_attributeThresholdPairsValue == null)
                {
                    _attributeThresholdPairsValue = new List<SmartAttributeThresholdPair>();

                    if (this.SmartAttributeData.Native.VendorAttributes != null)
                    {
                        foreach (var va in this.SmartAttributeData.Native.VendorAttributes)
                        {
                            var vaId = va.ID;
                            var vendorAttribute = new SmartVendorAttribute(va, AttributeMeanings.GetMeaning(va.ID));

                            // Thresholds are found by ID, not by position; when several share the
                            // ID, the first one wins.
                            var vtEnumeration = this.SmartThresholdData.Native.VendorThresholds.Where(vt2 => vt2.ID == vaId);
                            // An attribute with no threshold entry gets a synthetic one with Value
                            // 0 and ten zero reserved bytes, so every attribute still yields a
                            // pair. By the strict less-than in SmartAttributeThresholdPair, such a
                            // pair never counts as past threshold for a non-negative value.
                            var vt = vtEnumeration.Any() ?
                                vtEnumeration.First() :
                                new SMART_VENDOR_THRESHOLD() { ID = va.ID, Value = 0, Reserved = new byte[10], };

                            var vendorThreshold = new SmartVendorThreshold(vt);
                            _attributeThresholdPairsValue.Add(new SmartAttributeThresholdPair(vendorAttribute, vendorThreshold));
                        }
                    }
                }

                return _attributeThresholdPairsValue;
            }
        }

        public SmartAttributeMeaningsBase AttributeMeanings { get; }
    }
}
