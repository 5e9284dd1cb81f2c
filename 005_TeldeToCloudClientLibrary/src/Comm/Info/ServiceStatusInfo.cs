using BelviRo.OmniStore;
using System;

namespace TeldeTo.Cloud.ClientLibrary.Comm.Info
{
    [Serializable]
    public class ServiceStatusInfo : IStorable
    {
        #region Nested Types

        #region Services

        /// <summary>
        /// Each stored status object is identified by one of these values.
        /// </summary>
        public enum Services
        {
            Connect,
            Signal,
            AppStates,
            Metrics,
            SettingsSynchronization,
            Update,
            License
        }

        #endregion
        #region ErrorTypes

        public enum ErrorTypes
        {
            /// <summary>
            /// The error is nonspecific.
            /// </summary>
            Nonspecific,
            /// <summary>
            /// Whatever we are trying to access, we don't have permission to access it.
            /// </summary>
            Security,
            /// <summary>
            /// The service is unavailable right now.
            /// </summary>
            Unavailable,
            /// <summary>
            /// Service not allowed in enterprise scenarios.
            /// </summary>
            NotAllowed
        }

        #endregion

        #endregion
        #region Members

        /// <summary>
        /// NonSerialized, so it is null after load and recreated lazily by WriteLock.
        /// </summary>
        [NonSerialized]
        private object _writeLock = new object();

        public object WriteLock
        {
            get { return _writeLock ?? (_writeLock = new object()); }
        }

        private Services _service;
        public Services Service
        {
            get => _service;
            // Setters without an equality check raise OnChange on every assignment, even when the
            // value is unchanged.
            set
            {
                lock (WriteLock)
                    _service = value;

                OnChange();
            }
        }

        private bool _isStarting;
        /// <summary>
        /// Indicates whether the service is currently starting.
        /// </summary>
        public bool IsStarting
        {
            get => _isStarting;
            set
            {
                lock (WriteLock)
                    _isStarting = value;

                OnChange();
            }
        }

        private bool _isRunning;
        /// <summary>
        /// Indicates whether the service is fully running. A service is considered to be running even if it is still starting or if it encountered an error.
        /// </summary>
        public bool IsRunning
        {
            get => _isRunning;
            set
            {
                lock (WriteLock)
                    _isRunning = value;

                OnChange();
            }
        }

        private bool _isWorking;
        /// <summary>
        /// Indicates whether the service is currently performing work.
        /// </summary>
        public bool IsWorking
        {
            get => _isWorking;
            set
            {
                lock (WriteLock)
                    _isWorking = value;

                OnChange();
            }
        }

        private bool _isErrorStarting;
        /// <summary>
        /// Indicates the service is stuck 'Starting'.
        /// </summary>
        public bool IsErrorStarting
        {
            get => _isErrorStarting;
            set
            {
                lock (WriteLock)
                    _isErrorStarting = value;

                OnChange();
            }
        }

        private bool _isErrorRunning;
        /// <summary>
        /// Indicates the service encountered an error while running.
        /// </summary>
        public bool IsErrorRunning
        {
            get => _isErrorRunning;
            set
            {
                // Equality check and assignment share the lock, so two racing writers cannot both
                // skip or both notify for the same value.
                lock (WriteLock)
                {
                    if (_isErrorRunning == value)
                        return;

                    _isErrorRunning = value;
                }

                OnChange();
            }
        }

        private ErrorTypes _errorType;
        public ErrorTypes ErrorType
        {
            get => _errorType;
            set
            {
                lock (WriteLock)
                    _errorType = value;

                OnChange();
            }
        }

        private string _errorMessage;
        /// <summary>
        /// Contains the error message from the error that is causing this service to be <see cref="IsErrorRunning"/>.
        /// </summary>
        public string ErrorMessage
        {
            get => _errorMessage;
            set
            {
                lock (WriteLock)
                {
                    if (_errorMessage == value)
                        return;

                    _errorMessage = value;
                }

                OnChange();
            }
        }

        private string _runningTitle;
        /// <summary>
        /// The running state title message.
        /// </summary>
        public string RunningTitle
        {
            get => _runningTitle;
            set
            {
                lock (WriteLock)
                {
                    if (_runningTitle == value)
                        return;

                    _runningTitle = value;
                }

                OnChange();
            }
        }

        private string _runningStatus;
        /// <summary>
        /// Contains the running state message.
        /// </summary>
        public string RunningStatus
        {
            get => _runningStatus;
            set
            {
                lock (WriteLock)
                {
                    if (_runningStatus == value)
                        return;

                    _runningStatus = value;
                }

                OnChange();
            }
        }

        /// <summary>
        /// Setting a status clears any running error unless the caller opts out.
        /// </summary>
        internal void SetRunningStatus(string title, string status, bool resetErrorRunning = true)
        {
            this.RunningTitle = title;
            this.RunningStatus = status;

            if (resetErrorRunning)
                this.ClearErrorRunning();
        }

        /// <summary>
        /// Clears any previous title so a stale one is not shown next to the new status.
        /// </summary>
        internal void SetRunningStatus(string status, bool resetErrorRunning = true)
        {
            this.RunningTitle = null;
            this.RunningStatus = status;

            if (resetErrorRunning)
                this.ClearErrorRunning();
        }

        /// <summary>
        /// Raises up to three change notifications, one per property, not a single combined one.
        /// </summary>
        internal void ClearErrorRunning()
        {
            this.IsErrorRunning = false;
            this.ErrorMessage = null;
            this.ErrorType = ErrorTypes.Nonspecific;
        }

        /// <summary>
        /// Only the exception message is kept; the stack trace and inner exceptions are dropped.
        /// </summary>
        internal void SetErrorRunning(Exception exception, ErrorTypes errorType = ErrorTypes.Nonspecific)
        {
            SetErrorRunning(exception.Message, errorType);
        }

        /// <summary>
        /// IsErrorRunning is set before the message, so handlers of the first notification can see
        /// the flag with the old message.
        /// </summary>
        internal void SetErrorRunning(string errorMessage, ErrorTypes errorType = ErrorTypes.Nonspecific)
        {
            this.IsErrorRunning = true;
            this.ErrorMessage = errorMessage;
            this.ErrorType = errorType;
        }

        #endregion

        #region Events

        [field: NonSerialized]
        public event IStorable.ChangedEventHandler Changed;

        private void OnChange()
        {
            Changed?.Invoke(this);
        }

        #endregion

        public object Clone()
        {
            lock (WriteLock)
                return MemberwiseClone();
        }
    }
}
