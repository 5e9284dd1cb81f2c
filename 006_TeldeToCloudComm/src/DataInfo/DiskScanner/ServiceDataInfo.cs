/*
 * Holds the scanner service's state for binding and raises PropertyChanged when a value changes.
 * The constructor subscribes to the lifecycle object it is given. On each change, the handler
 * reads the lifecycle's current state and start error and maps them onto the smaller ServiceStates
 * set. The other values are set from outside through their properties, and every setter ignores a
 * write equal to the current value, so no redundant notification is raised.
 */
using System;
using System.ComponentModel;
using TeldeTo.Cloud.Comm.Plumbing.Service.ActiveStates;

namespace TeldeTo.Cloud.Comm.DataInfo.DiskScanner;

public class ServiceDataInfo : INotifyPropertyChanged
{
   // State

   public enum ServiceStates
   {
      NotRunning,
      Starting,
      Running,
      Exiting,
      /// <summary>
      /// Produced only when the lifecycle is not running and has reported a start error.
      /// </summary>
      ErrorStarting
   }


   // Private Variables

   private readonly ServiceLifecycleActiveState _serviceLifecycle;

   private bool _isTeldeToScannerRunning;

   public string? _teldeToScannerServiceStateChangeError;
   private bool _macOSFullDiskAccessPermissionRequired;
   private ServiceStates _serviceState;
   private string? _serviceStartError;

   // Constructor

   public ServiceDataInfo(ServiceLifecycleActiveState serviceLifecycle)
   {
      _serviceLifecycle = serviceLifecycle;
      serviceLifecycle.OnIsActiveChanged += ServiceLifecycle_OnIsActiveChanged;
   }

   private void ServiceLifecycle_OnIsActiveChanged(object? sender, EventArgs e)
   {
      var serviceLifecycleState = _serviceLifecycle.CurrentState;
      // The error message is read before the mapping because the NotRunning case below depends on
      // it.
      _serviceStartError = _serviceLifecycle.StartError?.Message;

      // Initializing and Starting both become Starting, NotRunning with a start error becomes
      // ErrorStarting, and any unmapped lifecycle state throws.
      ServiceState = serviceLifecycleState switch
      {
         ServiceLifecycleActiveState.ServiceLifecycleStates.NotRunning => _serviceStartError is null ? ServiceStates.NotRunning : ServiceStates.ErrorStarting,
         ServiceLifecycleActiveState.ServiceLifecycleStates.Initializing => ServiceStates.Starting,
         ServiceLifecycleActiveState.ServiceLifecycleStates.Starting => ServiceStates.Starting,
         ServiceLifecycleActiveState.ServiceLifecycleStates.Running => ServiceStates.Running,
         ServiceLifecycleActiveState.ServiceLifecycleStates.Exiting => ServiceStates.Exiting,
         _ => throw new ArgumentOutOfRangeException(),
      };
   }


   // Public Properties

   public bool IsTeldeToScannerRunning
   {
      get => _isTeldeToScannerRunning;
      set
      {
         if ( _isTeldeToScannerRunning == value )
            return;

         _isTeldeToScannerRunning = value;
         OnChanged();
      }
   }

   public string? TeldeToScannerServiceStateChangeError
   {
      get => _teldeToScannerServiceStateChangeError;
      set { if ( _teldeToScannerServiceStateChangeError == value ) return; _teldeToScannerServiceStateChangeError = value; OnChanged(); }
   }

   public bool MacOSFullDiskAccessPermissionRequired
   {
      get => _macOSFullDiskAccessPermissionRequired;
      set { if ( _macOSFullDiskAccessPermissionRequired == value ) return; _macOSFullDiskAccessPermissionRequired = value; OnChanged(); }
   }

   public ServiceStates ServiceState
   {
      get => _serviceState;
      set { if ( _serviceState == value ) return; _serviceState = value; OnChanged(); }
   }

   public string? ServiceStartError
   {
      get => _serviceStartError;
      set { if ( _serviceStartError == value ) return; _serviceStartError = value; OnChanged(); }
   }


   // INotifyPropertyChanged

   public event PropertyChangedEventHandler? PropertyChanged;

   /// <summary>
   /// Callers pass no name, so the event carries a null property name, which INotifyPropertyChanged
   /// listeners treat as every property having changed.
   /// </summary>
   private void OnChanged(string? propertyName = null) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
}
