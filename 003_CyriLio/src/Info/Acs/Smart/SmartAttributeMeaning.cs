/*
 * Immutable description of one SMART attribute ID as produced by
 * SmartAttributeMeaningsBase.GetMeaning, with a back-reference to the meanings set that created
 * it.
 */
namespace CyriLio.Info.Acs.Smart
{
    public class SmartAttributeMeaning
    {
        public readonly SmartAttributeMeaningsBase Meanings;
        public readonly string Name;
        public readonly string Description;
        public readonly SmartVendorAttribute.RawHumanFormats Format;
        public readonly SmartVendorAttribute.WarningTypes Warning;
        public readonly bool IgnoreWarning;
        /// <summary>
        /// GetMeaning substitutes an empty string when the provider returns null, so this is never
        /// null on that path.
        /// </summary>
        public readonly string IgnoreWarningValue;
        public readonly SmartVendorAttribute.AttributeTypes AttributeType;
        /// <summary>
        /// 255 means no override: SmartAttributeThresholdPair takes Math.Min with the drive
        /// threshold, so lower values tighten the check.
        /// </summary>
        public readonly byte OverrideThresholdValue;

        public SmartAttributeMeaning(SmartAttributeMeaningsBase meanings, string name, string description, SmartVendorAttribute.RawHumanFormats format, SmartVendorAttribute.WarningTypes warning, bool ignoreWarning, string ignoreWarningValue, SmartVendorAttribute.AttributeTypes attributeType, byte overrideThresholdValue = 255)
        {
            Meanings = meanings;
            Name = name;
            Description = description;
            Format = format;
            Warning = warning;
            IgnoreWarning = ignoreWarning;
            IgnoreWarningValue = ignoreWarningValue;
            AttributeType = attributeType;
            OverrideThresholdValue = overrideThresholdValue;
        }
    }
}
