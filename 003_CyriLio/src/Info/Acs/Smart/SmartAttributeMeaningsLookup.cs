/*
 * Meanings set driven entirely by caller-supplied delegates, so attribute tables can live outside
 * this class. The four required functions give the name, format, warning and type for each ID. The
 * optional scalar lookups are called once in the constructor, and their results are copied into
 * the base properties. Ignore-warning and threshold override have no delegates and keep the base
 * defaults.
 */
using System;
using System.Linq;

namespace CyriLio.Info.Acs.Smart
{
    public class SmartAttributeMeaningsLookup : SmartAttributeMeaningsBase
    {
        private readonly Func<int, SmartVendorAttribute.RawHumanFormats> formatLookup;
        private readonly Func<int, SmartVendorAttribute.WarningTypes> warningLookup;
        private readonly Func<int, SmartVendorAttribute.AttributeTypes> attributeTypeLookup;
        private readonly Func<int, string> nameLookup;
        /// <summary>
        /// Optional; when null, descriptions fall back to the base default.
        /// </summary>
        private readonly Func<int, string>? descriptionLookup;

        protected override SmartVendorAttribute.RawHumanFormats GetFormat(int attributeId)
        {
            return formatLookup(attributeId);
        }

        protected override string GetName(int attributeId)
        {
            return nameLookup(attributeId);
        }

        protected override string? GetDescription(int attributeId)
        {
            // Falls back to the base result both when no delegate was given and when the delegate
            // itself returns null.
            return descriptionLookup?.Invoke(attributeId) ?? base.GetDescription(attributeId);
        }

        protected override SmartVendorAttribute.WarningTypes GetWarning(int attributeId)
        {
            return warningLookup(attributeId);
        }

        protected override SmartVendorAttribute.AttributeTypes GetAttributeType(int attributeId)
        {
            return attributeTypeLookup(attributeId);
        }

        /// <summary>
        /// Create a new instance from lookup functions.
        /// </summary>
        /// <param name="formatLookup"></param>
        /// <param name="warningLookup"></param>
        /// <param name="nameLookup"></param>
        /// <param name="descriptionLookup"></param>
        public SmartAttributeMeaningsLookup(
            Func<int, SmartVendorAttribute.RawHumanFormats> formatLookup,
            Func<int, SmartVendorAttribute.WarningTypes> warningLookup,
            Func<int, SmartVendorAttribute.AttributeTypes> attributeTypeLookup,
            Func<int, string> nameLookup,
            Func<int, string>? descriptionLookup = null,
            Func<bool?>? isSsdLookup = null,
            Func<int?>? maximumLoadUnloadCyclesLookup = null,
            Func<int?>? maximumOperatingTemperatureCLookup = null,
            Func<long?>? mtbfHoursLookup = null,
            Func<int?>? warrantyMonthsLookup = null)
        {
            // The required delegates are stored as given; a null one throws only when GetMeaning
            // first invokes it.
            this.formatLookup = formatLookup;
            this.warningLookup = warningLookup;
            this.attributeTypeLookup = attributeTypeLookup;
            this.nameLookup = nameLookup;
            this.descriptionLookup = descriptionLookup;

            // Each optional lookup runs exactly once here, so later changes in what it would
            // return are not seen. Omitted lookups leave the property null, and CdlMonths,
            // CdlGbPerDay and Afr have no lookup parameter at all.
            if (isSsdLookup != null)
                IsSsd = isSsdLookup();

            if (maximumLoadUnloadCyclesLookup != null)
                MaximumLoadUnloadCycles = maximumLoadUnloadCyclesLookup();

            if (maximumOperatingTemperatureCLookup != null)
                MaximumOperatingTemperatureC = maximumOperatingTemperatureCLookup();

            if (mtbfHoursLookup != null)
                MtbfHours = mtbfHoursLookup();

            if (warrantyMonthsLookup != null)
                WarrantyMonths = warrantyMonthsLookup();
        }
    }
}
