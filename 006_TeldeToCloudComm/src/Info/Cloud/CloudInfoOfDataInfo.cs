/*
 * Gives a CloudInfo one null entry per public instance property declared directly on TDataInfo,
 * added after the base constructor has written the id entries.
 */
using BelviRo.OmniStore;

namespace TeldeTo.Cloud.Comm.Info.Cloud
{
    public class CloudInfoOfDataInfo<TDataInfo> : CloudInfo
    {
        public CloudInfoOfDataInfo()
        {
            InitializePropertiesToNullFromType<TDataInfo>();
        }

        public CloudInfoOfDataInfo(IStorable parent) : base(parent as CloudInfo)
        {
            InitializePropertiesToNullFromType<TDataInfo>();
        }
    }
}
