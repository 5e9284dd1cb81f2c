/*
 * Collects the named constants and small types that the IOKit bindings need. These are registry
 * plane and notification names, return codes, power-event dictionary keys and types, and system
 * power message codes. They also include assertion levels and types and power-source type strings.
 * Two uint wrapper structs give distinct types to connection and object handles, and two Cdecl
 * delegates describe the native callback shapes.
 */
using System;
using System.Runtime.InteropServices;

namespace CyriLio.Platforms.macos
{
    public static partial class IOKit
    {
        /// <summary>
        /// Plane names select which registry tree a path is built in; the service plane is the
        /// default for IORegistryEntryGetPath.
        /// </summary>
        public const string kIOServicePlane = "IOService";
        public const string kIOPowerPlane = "IOPower";
        public const string kIODeviceTreePlane = "IODeviceTree";
        public const string kIOAudioPlane = "IOAudio";
        public const string kIOFireWirePlane = "IOFireWire";
        public const string kIOUSBPlane = "IOUSB";

        public const string kIOPublishNotification = "IOServicePublish";
        public const string kIOFirstPublishNotification = "IOServiceFirstPublish";
        public const string kIOMatchedNotification = "IOServiceMatched";
        public const string kIOFirstMatchNotification = "IOServiceFirstMatch";
        public const string kIOTerminatedNotification = "IOServiceTerminate";
        public const string kIOWillTerminateNotification = "IOServiceWillTerminate";

        public const int kIOReturnSuccess = 0x0;
        /// <summary>
        /// 0xE00002C1 is 3758097089, which exceeds int.MaxValue, so it is stored as its signed
        /// 32-bit form: 3758097089 minus 4294967296 gives -536870207.
        /// </summary>
        public const int kIOReturnNotPrivileged = -536870207; // 0xe00002c1;


        // Power Management Defines
        public const string kIOPMPowerEventTimeKey = "time";
        public const string kIOPMPowerEventAppNameKey = "scheduledby";
        public const string kIOPMPowerEventAppPidKey = "appPID";
        public const string kIOPMPowerEventTypeKey = "eventtype";

        public const string kIOPMAutoWake = "wake";
        public const string kIOPMAutoPowerOn = "poweron";
        public const string kIOPMAutoWakeOrPowerOn = "wakepoweron";
        public const string kIOPMAutoSleep = "sleep";
        public const string kIOPMAutoShutdown = "shutdown";
        public const string kIOPMAutoRestart = "restart";

        /// <summary>
        /// These message codes have the high bit set, so they are uint; they arrive as messageType
        /// in IOServiceInterestCallback.
        /// </summary>
        public const uint kIOMessageCanSystemSleep = 0xE0000270;
        public const uint kIOMessageSystemWillSleep = 0xE0000280;
        public const uint kIOMessageSystemWillNotSleep = 0xE0000290;
        public const uint kIOMessageSystemHasPoweredOn = 0xE0000300;
        public const uint kIOMessageSystemWillPowerOn = 0xE0000320;

        /// <summary>
        /// Levels passed to IOPMAssertionCreateWithName: 255 turns the assertion on, 0 turns it
        /// off.
        /// </summary>
        public const uint kIOPMAssertionLevelOff = 0; // 0x0
        public const uint kIOPMAssertionLevelOn = 255; // 0xff

        public const string kIOPMAssertPreventUserIdleSystemSleep = "PreventUserIdleSystemSleep";
        public const string kIOPMAssertPreventUserIdleDisplaySleep = "PreventUserIdleDisplaySleep";
        public const string kIOPMAssertPreventDiskIdle = "PreventDiskIdle";
        public const string kIOPMAssertNetworkClientActive = "NetworkClientActive";

        /// <summary>
        /// Strings that IOPSGetProvidingPowerSourceType reports for the current power source.
        /// </summary>
        public const string kIOPMACPowerKey = "AC Power";
        public const string kIOPMBatteryPowerKey = "Battery Power";
        public const string kIOPMUPSPowerKey = "UPS Power";

        /// <summary>
        /// The struct has a single uint field, so its layout equals uint and it can be passed
        /// directly in native signatures. The implicit conversions make it interchangeable with raw
        /// values in both directions.
        /// </summary>
        public readonly struct IoConnect : IEquatable<IoConnect>
        {
            public readonly uint Value;

            public IoConnect(uint value) => this.Value = value;

            public bool Equals(IoConnect other) => this.Value == other.Value;
            public override bool Equals(object obj) => obj is IoConnect other && Equals(other);
            /// <summary>
            /// The cast is unchecked by default, so values above int.MaxValue give negative hash
            /// codes.
            /// </summary>
            public override int GetHashCode() => (int)this.Value;

            public static implicit operator uint(IoConnect v) => v.Value;
            public static implicit operator IoConnect(uint v) => new IoConnect(v);

            public override string ToString() => this.Value.ToString();
        }

        /// <summary>
        /// Same layout and conversions as IoConnect. IODeregisterForSystemPower takes it by ref,
        /// which passes a pointer to the uint.
        /// </summary>
        public readonly struct IoObject : IEquatable<IoObject>
        {
            public readonly uint Value;

            public IoObject(uint value) => this.Value = value;

            public bool Equals(IoObject other) => this.Value == other.Value;
            public override bool Equals(object obj) => obj is IoObject other && Equals(other);
            public override int GetHashCode() => (int)this.Value;

            public static implicit operator uint(IoObject v) => v.Value;
            public static implicit operator IoObject(uint v) => new IoObject(v);

            public override string ToString() => this.Value.ToString();
        }

        /// <summary>
        /// A delegate handed to native code must stay referenced for as long as the native side can
        /// invoke it, or the collector may free it.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public unsafe delegate void IOServiceInterestCallback(IntPtr refCon, uint service, uint messageType, IntPtr messageArgument);

        /// <summary>
        /// The iterator must be drained with IOIteratorNext on each call, or IOKit does not deliver
        /// further matching notifications.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public unsafe delegate void IOServiceMatchingCallback(IntPtr refCon, IntPtr iterator);
    }
}
