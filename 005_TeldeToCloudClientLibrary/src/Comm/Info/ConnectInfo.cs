/*
 * Holds the client's connection and token state as a storable object that can be serialized,
 * cloned and observed. Every writable property follows one pattern: the setter takes WriteLock,
 * returns early when the new value equals the current one, stores it, leaves the lock and only
 * then raises Changed, so an unchanged value raises nothing. Properties marked JsonProperty, the
 * internal ones included, are written by Newtonsoft.Json, while the lock object and the event
 * subscribers are kept out of serialization. Reset clears the in-progress connecting state, and
 * Clone makes a shallow copy taken under the lock.
 */
using BelviRo.OmniStore;
using Serilog;
using System;

namespace TeldeTo.Cloud.ClientLibrary.Comm.Info
{
    [Serializable]
    public class ConnectInfo : IStorable, ICloneable
    {
        [NonSerialized]
        object _writeLock = new object();
        public object WriteLock
        {
            get
            {
                // The field is NonSerialized, and binary deserialization runs no field
                // initializers, so it can be null on a deserialized instance; the getter recreates
                // it on first use.
                if (_writeLock == null) _writeLock = new object();
                return _writeLock;
            }
        }

        /// <summary>
        /// A new instance starts at None because None is the first member and so the default value
        /// of _connectingState.
        /// </summary>
        public enum ConnectingStates
        {
            None,
            Connecting,
            WaitingForAuthorization,
            Error
        }

        /// <summary>
        /// Being a record, it compares by value, so assigning Connected a new record with the same
        /// three values raises no Changed event.
        /// </summary>
        public record ConnectedInfo(string DeviceName, string UserName, Guid UserId);

        [Newtonsoft.Json.JsonProperty]
        public bool IsConnecting
        {
            get
            {
                return _isConnecting;
            }
            set
            {
                lock (WriteLock)
                {
                    if (_isConnecting == value)
                    {
                        return;
                    }

                    _isConnecting = value;
                }
                // Changed is raised after the lock is released, so handlers run without WriteLock
                // held and other threads setting properties are not kept waiting while they run.
                OnChange();
            }
        }
        bool _isConnecting;

        [Newtonsoft.Json.JsonProperty]
        public ConnectingStates ConnectingState
        {
            get
            {
                return _connectingState;
            }
            internal set
            {
                lock (WriteLock)
                {
                    if (_connectingState == value)
                    {
                        return;
                    }

                    _connectingState = value;
                }
                OnChange();
            }
        }
        ConnectingStates _connectingState;

        [Newtonsoft.Json.JsonProperty]
        public bool IsConnected
        {
            get
            {
                return _isConnected;
            }
            set
            {
                lock (WriteLock)
                {
                    if (_isConnected == value)
                    {
                        return;
                    }

                    _isConnected = value;
                    // Dropping the connection also clears the connected details. _connected is set
                    // directly instead of through Connected, so the whole change raises a single
                    // Changed event.
                    if (value == false)
                    {
                        _connected = null;
                    }
                }
                OnChange();
            }
        }
        bool _isConnected;

        [Newtonsoft.Json.JsonProperty]
        public bool IsAutoConnecting
        {
            get
            {
                return _isAutoConnecting;
            }
            internal set
            {
                lock (WriteLock)
                {
                    if (_isAutoConnecting == value)
                    {
                        return;
                    }

                    _isAutoConnecting = value;
                }
                OnChange();
            }
        }
        bool _isAutoConnecting;

        [Newtonsoft.Json.JsonProperty]
        public bool IsDisconnecting
        {
            get
            {
                return _isDisconnecting;
            }
            set
            {
                lock (WriteLock)
                {
                    if (_isDisconnecting == value)
                    {
                        return;
                    }

                    _isDisconnecting = value;
                }
                OnChange();
            }
        }
        bool _isDisconnecting;

        [Newtonsoft.Json.JsonProperty]
        public bool IsStoreInitialSynchronization
        {
            get
            {
                return _isStoreInitialSynchronization;
            }
            internal set
            {
                lock (WriteLock)
                {
                    if (_isStoreInitialSynchronization == value)
                    {
                        return;
                    }

                    _isStoreInitialSynchronization = value;
                }
                OnChange();
            }
        }
        bool _isStoreInitialSynchronization;

        [Newtonsoft.Json.JsonProperty]
        public string ConnectingErrorMessage
        {
            get
            {
                return _connectingErrorMessage;
            }
            set
            {
                lock (WriteLock)
                {
                    // Strings compare by value here, so assigning an equal string raises nothing;
                    // null and empty count as different values.
                    if (_connectingErrorMessage == value)
                    {
                        return;
                    }

                    _connectingErrorMessage = value;
                }
                OnChange();
            }
        }
        string _connectingErrorMessage;

        [Newtonsoft.Json.JsonProperty]
        public bool IsTokenError
        {
            get
            {
                return _isTokenError;
            }
            set
            {
                lock (WriteLock)
                {
                    if (_isTokenError == value)
                    {
                        return;
                    }

                    _isTokenError = value;
                }
                OnChange();
            }
        }
        bool _isTokenError;

        [Newtonsoft.Json.JsonProperty]
        public ServiceStatusInfo.ErrorTypes TokenErrorType
        {
            get
            {
                return _tokenErrorType;
            }
            set
            {
                lock (WriteLock)
                {
                    if (_tokenErrorType == value)
                    {
                        return;
                    }

                    _tokenErrorType = value;
                }
                OnChange();
            }
        }
        ServiceStatusInfo.ErrorTypes _tokenErrorType;

        [Newtonsoft.Json.JsonProperty]
        public string TokenErrorMessage
        {
            get
            {
                return _tokenErrorMessage;
            }
            set
            {
                lock (WriteLock)
                {
                    if (_tokenErrorMessage == value)
                    {
                        return;
                    }

                    _tokenErrorMessage = value;
                }
                OnChange();
            }
        }
        string _tokenErrorMessage;

        [Newtonsoft.Json.JsonProperty]
        internal DateTime? TokenExpiresAtUtc
        {
            get
            {
                return _tokenExpiresAtUtc;
            }
            set
            {
                lock (WriteLock)
                {
                    // In the nullable comparison null equals only null, so going from null to a
                    // time, or back, always raises Changed.
                    if (_tokenExpiresAtUtc == value)
                    {
                        return;
                    }

                    _tokenExpiresAtUtc = value;
                }
                OnChange();
            }
        }
        DateTime? _tokenExpiresAtUtc;

        [Newtonsoft.Json.JsonProperty]
        public bool IsTokenRefreshing
        {
            get
            {
                return _isTokenRefreshing;
            }
            set
            {
                lock (WriteLock)
                {
                    if (_isTokenRefreshing == value)
                    {
                        return;
                    }

                    _isTokenRefreshing = value;
                }
                OnChange();
            }
        }
        bool _isTokenRefreshing;

        [Newtonsoft.Json.JsonProperty]
        internal bool IsServiceRestartQueued
        {
            get
            {
                return _isServiceRestartQueued;
            }
            set
            {
                lock (WriteLock)
                {
                    if (_isServiceRestartQueued == value)
                    {
                        return;
                    }

                    _isServiceRestartQueued = value;
                }
                OnChange();
            }
        }
        bool _isServiceRestartQueued;

        [Newtonsoft.Json.JsonProperty]
        public ConnectedInfo Connected
        {
            get
            {
                return _connected;
            }
            set
            {
                lock (WriteLock)
                {
                    if (_connected == value)
                    {
                        return;
                    }

                    _connected = value;
                }
                OnChange();
            }
        }
        ConnectedInfo _connected;

        /// <summary>
        /// While above zero, the device knowledge API is not called. It is what is left until
        /// TimeoutFreeEnd, so it reaches zero when the period ends, after a restart too.
        /// </summary>
        [Newtonsoft.Json.JsonIgnore]
        public TimeSpan TimeoutFreePeriod
        {
            // Example: if TimeoutFreeEnd lies 30 seconds after now, this returns 30 seconds; once
            // now has passed the end, the negative tick difference is clamped to zero.
            get => TimeSpan.FromTicks(Math.Max(0, (TimeoutFreeEnd - DateTime.UtcNow).Ticks));
            // Only the end time is stored, through TimeoutFreeEnd, so the change is serialized and
            // raises Changed; assigning zero ends the period at once.
            set => TimeoutFreeEnd = DateTime.UtcNow + value;
        }

        [Newtonsoft.Json.JsonProperty]
        public DateTime TimeoutFreeEnd
        {
            get
            {
                return _timeoutFreeEnd;
            }
            set
            {
                lock (WriteLock)
                {
                    if (_timeoutFreeEnd == value)
                    {
                        return;
                    }

                    _timeoutFreeEnd = value;
                }
                OnChange();
            }
        }
        /// <summary>
        /// Defaults to DateTime.MinValue, so a fresh instance has no timeout-free period.
        /// </summary>
        DateTime _timeoutFreeEnd;

        /// <summary>
        /// Each assignment goes through its setter, so every value that actually changes raises its
        /// own Changed event, up to five in all. The connection flags, the token fields, Connected
        /// and TimeoutFreeEnd keep their values.
        /// </summary>
        internal void Reset()
        {
            IsConnecting = false;
            ConnectingState = ConnectingStates.None;
            ConnectingErrorMessage = null;
            IsServiceRestartQueued = false;

            // Don't call Synchronization.UpdateSynchronizingStores().
            // It will be called as part of the auto-reconnect logic.
            IsStoreInitialSynchronization = false;
        }

        /// <summary>
        /// NonSerialized on the backing field keeps subscribers out of binary serialization, so a
        /// deserialized instance starts with no handlers.
        /// </summary>
        [field: NonSerialized]
        public event IStorable.ChangedEventHandler Changed;
        private void OnChange()
        {
            if (Changed != null) Changed(this);
        }

        /// <summary>
        /// MemberwiseClone copies field values only: the clone shares the lock object, the
        /// Connected record and the Changed handlers with the original. Holding WriteLock means no
        /// setter can be halfway through, so a clone never shows IsConnected false while Connected
        /// is still set.
        /// </summary>
        public object Clone()
        {
            lock (WriteLock)
            {
                return MemberwiseClone();
            }
        }
    }
}
