/*
 * Read-only wrapper that exposes a native SMART threshold block through Native;
 * SmartAttributeThresholdData uses it to pair thresholds with attributes.
 */
using CyriLio.Interfaces;
using static CyriLio.Smart;

namespace CyriLio.Info.Acs.Smart
{
    /// <summary>
    /// Drive SMART threshold data
    /// </summary>
    public class SmartThresholdData
    {
        private readonly SMART_THRESHOLD_DATA nativeValue;
        public SMART_THRESHOLD_DATA Native => nativeValue;

        public SmartThresholdData(SMART_THRESHOLD_DATA _native)
        {
            nativeValue = _native;
        }
    }
}
