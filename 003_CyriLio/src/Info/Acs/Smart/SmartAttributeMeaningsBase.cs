/*
 * Template that maps an attribute ID to a SmartAttributeMeaning. Subclasses must supply name,
 * format, warning and type, and they may override the description, ignore-warning and
 * threshold-override defaults. The nullable drive properties are settable metadata and stay null
 * unless a subclass or caller sets them.
 */
namespace CyriLio.Info.Acs.Smart
{
    public abstract class SmartAttributeMeaningsBase
    {
        public bool? IsSsd { get; set; }
        public int? MaximumLoadUnloadCycles { get; set; }
        public int? MaximumOperatingTemperatureC { get; set; }
        public long? MtbfHours { get; set; }
        public int? WarrantyMonths { get; set; }
        public int? CdlMonths { get; set; }
        public int? CdlGbPerDay { get; set; }
        public double? Afr { get; set; }

        public SmartAttributeMeaning GetMeaning(int attributeId)
        {
            // Each call builds a new SmartAttributeMeaning from the current hooks; nothing is
            // cached, so repeated IDs yield distinct but equal objects.
            GetIgnoreWarning(attributeId, out var ignoreWarning, out var ignoreWarningValue);

            var meaning =
                new SmartAttributeMeaning(this,
                  GetName(attributeId),
                  GetDescription(attributeId),
                  GetFormat(attributeId),
                  GetWarning(attributeId),
                  ignoreWarning,
                  ignoreWarningValue ?? string.Empty,
                  GetAttributeType(attributeId),
                  GetOverrideThresholdValue(attributeId));

            return meaning;
        }

        protected abstract string GetName(int attributeId);
        protected abstract SmartVendorAttribute.RawHumanFormats GetFormat(int attributeId);
        protected abstract SmartVendorAttribute.WarningTypes GetWarning(int attributeId);
        /// <summary>
        /// The default description is null, and GetMeaning passes it through unchanged.
        /// </summary>
        protected virtual string? GetDescription(int attributeId) { return null; }
        protected abstract SmartVendorAttribute.AttributeTypes GetAttributeType(int attributeId);
        /// <summary>
        /// The defaults give no ignore-warning and an override of 255, which leaves the drive
        /// threshold in force.
        /// </summary>
        protected virtual void GetIgnoreWarning(int attributeId, out bool ignoreWarning, out string? ignoreWarningValue)
        {
            ignoreWarning = false;
            ignoreWarningValue = null;
        }
        protected virtual byte GetOverrideThresholdValue(int attributeId) { return 255; }
    }
}
