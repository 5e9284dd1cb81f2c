/*
 * Summarises scan state across every controller's block devices so that start and stop controls
 * can be enabled or disabled. IsAnyScanning and IsAllStopping walk from controllers to devices to
 * each device's first BlockDeviceScanInfo under the store lock. StopEnabled and StartEnabled
 * combine those two results.
 */
using System.Linq;
using BelviRo.DataInfo;
using BelviRo.OmniStore;
using TeldeTo.Cloud.Comm.Info.DiskScanner;

namespace TeldeTo.Cloud.Comm.DataInfo.DiskScanner;

public class ControllersDataInfo : BaseItemsDataInfo<ControllerInfo>
{
   // Public Properties

   public bool IsAnyScanning
   {
      get
      {
         if ( IsEmpty ) return false;

         var ret = false;
         Store.UsingLock(() =>
      {
         var devs = from c in Items
                    from d in Store.GetObjects<BlockDeviceInfo>(c)
                    let dsi = Store.GetFirstObject<BlockDeviceScanInfo>(d)
                    where dsi.ScanStatus != 0
                    select d;
         ret = devs.Any();
      });

         return ret;
      }
   }

   public bool IsAllStopping
   {
      get
      {
         if ( IsEmpty ) return false;

         var ret = false;
         Store.UsingLock(() =>
      {
         var devScanStatuses = from c in Items
                               from d in Store.GetObjects<BlockDeviceInfo>(c)
                               let dsi = Store.GetFirstObject<BlockDeviceScanInfo>(d)
                               where dsi.IsActivelyScanning
                               select dsi.ScanStatus;

         // With no actively scanning devices this is false, because All alone would be true on an
         // empty sequence.
         ret = devScanStatuses.Any() && devScanStatuses.All(s => s == BlockDeviceScanInfo.ScanStatuses.Stopping);
      });

         return ret;
      }
   }

   public bool StopEnabled => IsAnyScanning && !IsAllStopping;

   /// <summary>
   /// Example: one device scanning and not stopping enables Stop and disables Start; when
   /// IsAllStopping is true, both are false.
   /// </summary>
   public bool StartEnabled => !IsAnyScanning && !IsAllStopping;


   // Constructor

   public ControllersDataInfo(
     Store theStore
   )
     : base(
      theStore,
      false,
      PropertyChangeTypes.All
   )
   {
      RegisterChildWatchType<BlockDeviceScanInfo>(
         nameof(IsAnyScanning),
         nameof(IsAllStopping),
         nameof(StopEnabled),
         nameof(StartEnabled)
      );
   }
}
