/*
 * Decides whether one attribute's normalized value, current or worst recorded, has dropped below
 * its threshold.
 */
using System;
using System.Linq;

namespace CyriLio.Info.Acs.Smart
{
    public class SmartAttributeThresholdPair
    {
        private readonly SmartVendorAttribute _attributeValue;
        private readonly SmartVendorThreshold _thresholdValue;

        public SmartVendorAttribute Attribute => _attributeValue;
        public SmartVendorThreshold Threshold => _thresholdValue;

        public bool IsPastThreshold(bool overrideIgnore = false)
        {
            // Guard order: missing objects, value 0, values of 254 and up, and attributes marked
            // IgnoreThreshold all report false before any comparison. IgnoreThreshold applies even
            // when overrideIgnore is true.
            if (Attribute == null)
                return false;

            if (Threshold == null)
                return false;

            if (Attribute.Native.Value == 0)
                return false;

            if (Attribute.Native.Value >= 254)
                return false;

            if (Attribute.Meaning.Warning == SmartVendorAttribute.WarningTypes.IgnoreThreshold)
                return false;

            // With overrideIgnore the drive threshold is used alone; otherwise the meaning's
            // override can only lower it. Example: value 90, threshold 100, override 80 gives true
            // with overrideIgnore and false without, since 90 < 80 fails.
            return overrideIgnore ?
                    Attribute.Native.Value < Threshold.Native.Value :
                    Attribute.Native.Value < Math.Min(Threshold.Native.Value, Attribute.Meaning.OverrideThresholdValue);
        }

        public bool WasPastThreshold(bool overrideIgnore = false)
        {
            if (Attribute == null)
                return false;

            if (Threshold == null)
                return false;

            if (Attribute.Native.Value == 0)
                return false;

            if (Attribute.Native.Value >= 254)
                return false;

            // Same test applied to Minimum, which must also lie between 1 and 253 to be compared.
            if (Attribute.Native.Minimum == 0)
                return false;

            if (Attribute.Native.Minimum >= 254)
                return false;

            if (Attribute.Meaning.Warning == SmartVendorAttribute.WarningTypes.IgnoreThreshold)
                return false;

            return overrideIgnore ?
                    Attribute.Native.Minimum < Threshold.Native.Value :
                    Attribute.Native.Minimum < Math.Min(Threshold.Native.Value, Attribute.Meaning.OverrideThresholdValue);
        }

        public SmartAttributeThresholdPair(SmartVendorAttribute attribute, SmartVendorThreshold threshold)
        {
            _attributeValue = attribute;
            _thresholdValue = threshold;
        }
    }
}
