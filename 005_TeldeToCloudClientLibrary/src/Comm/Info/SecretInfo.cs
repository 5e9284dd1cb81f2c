/*
 * Keeps the refresh and access tokens only in protected byte form, plus the issue time and
 * lifetime. Protect and Unprotect convert between a string and protected bytes through
 * DataProtectionExtensions, using one fixed purpose string. Callers store Protect's result in the
 * byte properties and read the string back with Unprotect. Each setter writes under WriteLock and
 * then raises Changed.
 */
using BelviRo.OmniStore;
using Serilog;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using System;
using System.Text;

namespace TeldeTo.Cloud.ClientLibrary.Comm.Info
{
    [Serializable]
    internal class SecretInfo : IStorable
    {
        #region Data

        [NonSerialized]
        private object _writeLock = new object();

        public object WriteLock
        {
            get { return _writeLock ?? (_writeLock = new object()); }
        }

        /// <summary>
        /// Both Protect and Unprotect pass this purpose. Bytes protected under any other purpose
        /// fail in Unprotect and come back as null.
        /// </summary>
        private const string DataProtectionPurpose = "TeldeTo.Cloud.ClientLibrary.Comm.Info.SecretInfo";
        private static ILogger _logger = Log.ForContext<SecretInfo>();

        private byte[] _refreshTokenProtected;
        public byte[] RefreshTokenProtected
        {
            get => _refreshTokenProtected;
            // Every assignment raises Changed, even when the same array is assigned again.
            set
            {
                lock (WriteLock)
                    _refreshTokenProtected = value;

                OnChange();
            }
        }

        private byte[] _accessTokenProtected;
        public byte[] AccessTokenProtected
        {
            get => _accessTokenProtected;
            set
            {
                lock (WriteLock)
                    _accessTokenProtected = value;

                OnChange();
            }
        }

        /// <summary>
        /// Returns null both for null input and for any failure, and a failure is logged as a
        /// warning. A null result therefore cannot tell a missing secret from an unreadable one.
        /// </summary>
        public static string Unprotect(byte[] protectedBytes)
        {
            if (protectedBytes == null)
                return null;

            try
            {
                var unprotectedBytes = DataProtectionExtensions.UnprotectData(protectedBytes, DataProtectionPurpose);
                return Encoding.UTF8.GetString(unprotectedBytes);
            }
            catch (Exception exception)
            {
                _logger.Warning(exception, "Error unprotecting secret.");
                return null;
            }
        }

        /// <summary>
        /// The secret is UTF-8 encoded before protecting. Unlike Unprotect, errors from ProtectData
        /// are not caught here and reach the caller.
        /// </summary>
        public static byte[] Protect(string secret)
        {
            if (secret == null)
                return null;

            byte[] bytes = Encoding.UTF8.GetBytes(secret);
            byte[] encryptedBytes = DataProtectionExtensions.ProtectData(bytes, DataProtectionPurpose);

            return encryptedBytes;
        }

        private DateTime _issuedAtUtc;
        public DateTime IssuedAtUtc
        {
            get => _issuedAtUtc;
            set
            {
                lock (WriteLock)
                    _issuedAtUtc = value;

                OnChange();
            }
        }

        private TimeSpan _expiresIn;
        public TimeSpan ExpiresIn
        {
            get => _expiresIn;
            set
            {
                lock (WriteLock)
                    _expiresIn = value;

                OnChange();
            }
        }

        #endregion

        #region Events

        [field: NonSerialized]
        public event IStorable.ChangedEventHandler Changed;

        /// <summary>
        /// This is public, unlike the other info types, so outside code can raise Changed without
        /// assigning a property.
        /// </summary>
        public void OnChange()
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
