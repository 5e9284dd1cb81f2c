/*
 * Exposes one BlockDeviceInfo from the store as bindable values: persistent keys, whether the
 * device can ping or is pinging, and a location label built from its BlockDeviceSettingsInfo
 * child. Every read takes the store lock and checks IsEmpty first. The constructor ties each value
 * to the store objects it reads, so changes to those objects reach listeners.
 */
using System;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using BelviRo.OmniStore;
using BelviRo.DataInfo;
using BelviRo.Disposable;

namespace TeldeTo.Cloud.Comm.DataInfo.DiskScanner;

public class BlockDeviceToolsDataInfo : BaseSpecificItemDataInfo<BlockDeviceInfo>
{
   // Public Properties

   public string PersistentKey => Store.UsingLock(() =>
 {
    if ( !IsEmpty )
       return Item.GetPersistentKey();

    // With no item, each read makes a fresh hyphenated GUID, so two reads return different keys.
    return Guid.NewGuid().ToString("D");
 });

   public string CloudPersistentKey => Store.UsingLock(() =>
 {
    if ( !IsEmpty )
       return Item.GetCloudPersistentKey();

    return Guid.NewGuid().ToString("D");
 });

   /// <summary>
   /// True when the device has no current activity or is already pinging.
   /// </summary>
   public bool CanPing => Store.UsingLock(() => !IsEmpty && Item.Activity is null or BlockDeviceInfo.Activities.Pinging);

   public bool IsPinging => Store.UsingLock(() => !IsEmpty && Item.Activity is BlockDeviceInfo.Activities.Pinging);

   public string? Location
   {
      get
      {
         using ( Store.UsingLockContext() )
         {
            if ( IsEmpty ) return null;

            var dsInfo = DeviceSettingsInfo;
            if ( dsInfo is null ) return null;

            var location = "";

            // Example: case "2" and bay "5" give "Case 2, Bay 5"; a bay alone gives "Bay 5";
            // neither gives an empty string, not null.
            if ( !string.IsNullOrEmpty(dsInfo.LocationCase) )
               location += "Case " + dsInfo.LocationCase;

            if ( !string.IsNullOrEmpty(dsInfo.LocationBay) )
            {
               if ( !string.IsNullOrEmpty(location) )
                  location += ", ";

               location += "Bay " + dsInfo.LocationBay;
            }

            return location.Trim();
         }
      }
   }


   // Internal Properties

   BlockDeviceSettingsInfo? DeviceSettingsInfo => Store.UsingLock(() => !IsEmpty ? Store.GetFirstObject<BlockDeviceSettingsInfo>(Item) : null);


   // Constructor

   public BlockDeviceToolsDataInfo(
     Store store,
     BlockDeviceInfo specificItem
   )
     : base(
        store,
        specificItem
     )
   {
      RegisterWatchSelf(
         nameof(IsPinging),
         nameof(CanPing)
      );

      // Location reads the settings child object rather than the item, so it is watched through
      // that child type.
      RegisterChildWatchType<BlockDeviceSettingsInfo>(
         nameof(Location)
      );
   }
}
