/*
 * Presents the store's SettingsInfo and related store objects as display values. These include the
 * automatic scan state as a flag, text, icon name and tooltip, update visibility from connection
 * and update state, the local time zone label, and whether wake-to-scan can be offered on this
 * machine. Most getters take the store lock and return a fixed value when no settings item exists.
 * The constructor registers each derived property against the store types it reads. It also
 * re-evaluates the time zone label on a timer, because that label depends on the clock rather than
 * on store data.
 */
using System;
using BelviRo.DataInfo;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using BelviRo.OmniStore;
using BelviRo.Disposable;
using CyriLio.Platforms.windows.Helpers;
using static CyriLio.WinNt;
using NodaTime;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Comm.Info.Tags;
using TeldeTo.Cloud.Comm.Extensions;

namespace TeldeTo.Cloud.Comm.DataInfo.DiskScanner;

public class SettingsDataInfo : BaseItemDataInfo<SettingsInfo>
{
   // Public Properties

   public string CurrentTimeZoneSuffix
   {
      get
      {
         try
         {
            // The current interval name of the NodaTime tzdb zone is used; if the lookup fails for
            // any reason, the catch falls back to the .NET daylight or standard name for the local
            // zone at this moment.
            var now = Instant.FromDateTimeUtc(DateTime.UtcNow);
            var timezone = DateTimeZoneProviders.Tzdb.GetSystemDefault();
            return timezone.GetZoneInterval(now).Name;
         }
         catch
         {
            return TimeZoneInfo.Local.IsDaylightSavingTime(DateTime.Now) ? TimeZoneInfo.Local.DaylightName : TimeZoneInfo.Local.StandardName;
         }
      }
   }

   public bool StartStopAutomatically
   {
      get
      {
         using ( Store.UsingLockContext() )
         {
            if ( IsEmpty ) return false;

            return Item.StartStopAutomatically;
         }
      }
   }

   public string StartStopAutomaticallyText
   {
      get
      {
         using ( Store.UsingLockContext() )
         {
            if ( IsEmpty ) return "";

            // Two fields give three states: enabled; paused, when disabled with a pause end set;
            // and disabled, when no pause end exists.
            if ( Item.StartStopAutomatically )
               return "Automatic Scanning Enabled";

            if ( Item.StartStopPausedUntil is null )
               return "Automatic Scanning Disabled";

            return "Automatic Scanning Paused";
         }
      }
   }

   public string StartStopAutomaticallyIconFileName
   {
      get
      {
         using ( Store.UsingLockContext() )
         {
            if ( IsEmpty ) return "off";

            // These are the same three states as the text, mapped to icon names; an empty settings
            // item shows as off.
            if ( Item.StartStopAutomatically )
               return "on";

            if ( Item.StartStopPausedUntil is null )
               return "off";

            return "paused";
         }
      }
   }

   public string StartStopAutomaticallyTooltip
   {
      get
      {
         if ( IsEmpty ) return "";

         if ( Item.StartStopAutomatically )
         {
            // A window of a day or more, or of zero or negative length, is treated as having no
            // time limit.
            if ( Item.ScanDuration >= TimeSpan.FromDays(1) || Item.ScanDuration <= TimeSpan.Zero )
            {
               return "Automatic scanning will take place at any time.";
            }
            // Example: a start of 22:00 and a stop of 06:00 give a sentence naming both times in
            // the current culture's long time pattern.
            return $"Automatic scanning will take place between {TimeOnly.FromTimeSpan(Item.ScanTimeOfDay):T} and {TimeOnly.FromTimeSpan(Item.ScanStopTimeOfDay):T}.";
         }

         if ( Item.StartStopPausedUntil is null )
         {
            return "Automatic scanning is disabled. Scans can be started and stopped manually at any time.";
         }

         // The remaining pause is measured in UTC and added to local now, so the end is shown in
         // local time. Example: a pause ending two hours from now shows local now plus two hours,
         // while a pause already past shows the plain sentence.
         var duration = Item.StartStopPausedUntil - DateTime.UtcNow;
         return duration > TimeSpan.Zero ? "Automatic scanning is paused until " + (DateTime.Now + duration!.Value).ToLocalStringWithTzUtc() + "." : "Automatic scanning is paused.";
      }
   }

   public bool UpdatesVisibility
   {
      get
      {
         using ( Main.Store.UsingLockContext() )
         {
            var connectInfo = Main.Store.GetFirstObject<ConnectInfo>();
            // UpdatesVisibility and CloudUpdatesVisibility are opposites: with no ConnectInfo, or
            // a disconnected one, local updates show and cloud updates hide.
            return connectInfo?.IsConnected is not true;
         }
      }
   }

   public bool CloudUpdatesVisibility
   {
      get
      {
         using ( Main.Store.UsingLockContext() )
         {
            var connectInfo = Main.Store.GetFirstObject<ConnectInfo>();
            return connectInfo?.IsConnected is true;
         }
      }
   }

   public bool IsTemperatureInFahrenheit
   {
      get
      {
         using ( Store.UsingLockContext() )
         {
            var isInStore = Main.Store.IsInStore(Item);
            return false;
         }
      }
   }

   public bool CloudUpdateTagVisibility
   {
      get
      {
         using ( Store.UsingLockContext() )
         {
            var updateTag = Store.GetFirstObject<UpdateAvailableTag>();
            var updateState = Store.GetFirstObject<UpdateStateInfo>();

            if ( updateTag is not null && updateState is not null )
            {
               // The tag is hidden while an update is downloading, waiting to download or
               // installing, so it is shown only when an update is available and not yet being
               // applied.
               return updateState.UpdatingState switch
               {
                  UpdateStateInfo.UpdatingStates.Downloading => false,
                  UpdateStateInfo.UpdatingStates.WaitingToDownload => false,
                  UpdateStateInfo.UpdatingStates.Installing => false,
                  _ => true,
               };
            }

            // Without both an update tag and an update state object, the tag is not shown.
            return false;
         }
      }
   }

   public bool WakeUpToScanVisibility
   {
      get
      {
         // Linux never offers wake-to-scan; other non-Windows systems, and Windows when the power
         // query fails, fall through to true.
         if ( OperatingSystem.IsLinux() )
         {
            return false;
         }

         var sysPowerCaps = new SYSTEM_POWER_CAPABILITIES();
         if ( OperatingSystem.IsWindows() && Power.TryGetSystemPowerCapabilities(out sysPowerCaps) )
         {
            // Any of these three checks hides the option: AoAc set, no wake alarm, or an
            // unspecified RTC wake state.
            if ( sysPowerCaps.AoAc )
            {
               return false;
            }

            if ( !sysPowerCaps.WakeAlarmPresent )
            {
               return false;
            }

            if ( sysPowerCaps.RtcWake == SYSTEM_POWER_STATE.PowerSystemUnspecified )
            {
               return false;
            }

            // Each flag needs the sleep state to be supported and RtcWake to be at or below that
            // state in enum order, so the clock can wake from that depth. Example: SystemS3 true
            // with RtcWake at Sleeping3 sets s3, but RtcWake at Sleeping3 with only S4 supported
            // sets no flag.
            var s1 = sysPowerCaps is { SystemS1: true, RtcWake: <= SYSTEM_POWER_STATE.PowerSystemSleeping1 };
            var s2 = sysPowerCaps is { SystemS2: true, RtcWake: <= SYSTEM_POWER_STATE.PowerSystemSleeping2 };
            var s3 = sysPowerCaps is { SystemS3: true, RtcWake: <= SYSTEM_POWER_STATE.PowerSystemSleeping3 };
            var s4 = sysPowerCaps is { SystemS4: true, RtcWake: <= SYSTEM_POWER_STATE.PowerSystemHibernate };
            if ( !s1 && !s2 && !s3 && !s4 )
            {
               return false;
            }
         }

         return true;
      }
   }


   // Constructor

   public SettingsDataInfo(
     Store theStore
   )
     : base(
      theStore
   )
   {
      RegisterWatchType<SettingsInfo>(
         nameof(StartStopAutomatically),
         nameof(StartStopAutomaticallyText),
         nameof(StartStopAutomaticallyIconFileName),
         nameof(StartStopAutomaticallyTooltip),
         nameof(Item),
         nameof(IsEmpty),
         nameof(IsNotEmpty),
         nameof(IsTemperatureInFahrenheit)
      );
      RegisterWatchType<ConnectInfo>(
         nameof(UpdatesVisibility),
         nameof(CloudUpdatesVisibility)
      );
      // CloudUpdateTagVisibility reads both the tag and the update state, so it is registered
      // against each type.
      RegisterWatchType<UpdateAvailableTag>(
         nameof(CloudUpdateTagVisibility)
      );
      RegisterWatchType<UpdateStateInfo>(
         nameof(CloudUpdateTagVisibility)
      );

      // The suffix depends on the clock, not on store data, so it is refreshed every five minutes
      // to pick up daylight saving changes.
      RegisterPeriodic(
         TimeSpan.FromMinutes(5),
         nameof(CurrentTimeZoneSuffix)
      );
   }
}
