/*
 * Turns received smart meanings into an attribute-meanings object that wraps them with the block
 * device settings, or returns defaults when there are none.
 */
using CyriLio.Info.Acs.Smart;

using TeldeTo.Cloud.Comm.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth;

namespace TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner.OnDeviceHealth;

public static class SmartMeaningsInfoExtensions
{
    extension(SmartMeaningsInfo smartMeanings)
    {
        public SmartAttributeMeaningsBase ToSmartAttributeMeanings(BlockDeviceSettingsInfo blockDeviceSettings)
        {
            // Extension members accept a null receiver, so missing meanings yield defaults and
            // blockDeviceSettings goes unused.
            if (smartMeanings is null)
            {
                return new SmartAttributeMeaningsDefault();
            }

            return new SmartMeaningsInfo.SmartAttributeMeaningsFromComm(smartMeanings, blockDeviceSettings);
        }
    }
}
