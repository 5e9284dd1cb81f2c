/*
 * Answers device questions against the BitFlock API while respecting a back-off window shared
 * through ConnectInfo.TimeoutFreePeriod. When that period is zero, both lookups call the API. A
 * "NotAvailable" reply sets the period to the server's RetryAfter, or to one minute if none is
 * given. While the period is nonzero, the USB passthrough lookup falls back to comparing HMAC
 * tokens against fixed values, whereas the SMART lookup throws ApiNotUsableException.
 */
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Service.Api;
using Serilog;
using TeldeTo.Cloud.ClientLibrary.Service.Exceptions;
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.Security;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;
using BelviRo.OmniStore.Accessors;

namespace TeldeTo.Cloud.ClientLibrary.Service
{
    public partial class BitFlockService
    {
        static ILogger _trace = Log.ForContext<BitFlockService>();

        /// <summary>
        /// This store item is shared with the connect services, so a back-off period set here is
        /// seen by every user of ConnectInfo.
        /// </summary>
        readonly SingleItem<ConnectInfo> _connectInfo = new(Main.Store);

        #region USB Passthrough Method

        /// <summary>
        /// Used when a "NotAvailable" reply has a default RetryAfter.
        /// </summary>
        static TimeSpan TimeoutRetryInterval = TimeSpan.FromMinutes(1);

        /// <summary>
        /// The ReturnMessage of a reply that says the service is not available now.
        /// </summary>
        const string BfNotAvailableStr = "NotAvailable";
        /// <summary>
        /// Written under _timeoutLock by TimeoutOccurred and restarted on each API timeout.
        /// </summary>
        Stopwatch? _lastTimeout;
        object _timeoutLock = new object();

        void TimeoutOccurred(string performingAction)
        {
            _trace.Warning("Timeout occurred while {PerformingAction}.", performingAction);
            lock (_timeoutLock)
            {
                _lastTimeout = Stopwatch.StartNew();
            }
        }

        /// <summary>
        /// Returns a one-letter method code, or null when the API call fails or returns nothing.
        /// Only a TimeoutException or HttpRequestException is turned into null; other exceptions
        /// propagate to the caller.
        /// </summary>
        public async Task<string?> LookupUsbPassthroughMethodAsync(
            string vendorId,
            string productId,
            string? revision,
            CancellationToken cancellationToken = default
        )
        {
            // Both checks read the period separately. Any nonzero value, including a negative one,
            // skips the API branch and goes to the local computation.
            if (_connectInfo.Item.TimeoutFreePeriod > TimeSpan.Zero)
            {
                _trace.Verbose("Using existing timeout free period {TimeoutFreePeriod}", _connectInfo.Item.TimeoutFreePeriod);
            }

            if (_connectInfo.Item.TimeoutFreePeriod == TimeSpan.Zero)
            {
                _trace.Verbose("No timeout free period. Using API.");

                var bitFlock = new Api.BitFlock();
                var request = new Api.Info.BitFlock.LookupUsbPassthroughMethodInfo
                {
                    VendorId = vendorId,
                    ProductId = productId,
                    Revision = revision,
                };

                try
                {
                    var result = await bitFlock.LookupUsbPassthroughMethodAsync(request, cancellationToken);

                    if (result == null)
                    {
                        _trace.Verbose("Api failed return null.");
                        return null;
                    }

                    // The reply's Method is still returned after the back-off period is recorded,
                    // so this call's answer is used as given.
                    if (result.ReturnMessage == BfNotAvailableStr)
                    {
                        var retryAfter = result.RetryAfter;
                        if (retryAfter == default)
                            retryAfter = TimeoutRetryInterval;

                        _connectInfo.Item.TimeoutFreePeriod = retryAfter;
                        _trace.Verbose("API failed return. Set timeout free period {TimeoutFreePeriod}.", _connectInfo.Item.TimeoutFreePeriod);
                    }

                    return result.Method;
                }
                catch (TimeoutException ex)
                {
                    // A timeout also restarts the _lastTimeout stopwatch, while an HTTP failure
                    // below only logs.
                    _trace.Warning(ex, "Request to API service failed.");
                    TimeoutOccurred("looking up USB passthrough method");
                    return null;
                }
                catch (System.Net.Http.HttpRequestException ex)
                {
                    _trace.Warning(ex, "Request to API service failed.");
                    return null;
                }
            }

            _trace.Verbose("Performing local token computation.");

            var key = "HMAC_KEY_PLACEHOLDER";
            // A null revision becomes an empty segment. For vendor "1234", product "5678" and no
            // revision, the first input is "b:1234:5678:".
            var revisionString = revision ?? "";

            // The same vendor, product and revision are hashed under three prefixes, checked in
            // the order b, m, p. The first token that matches its fixed value decides the result.
            var input = $"b:{vendorId}:{productId}:{revisionString}";

            var usbPassthroughBlockedToken = GenerateHmacToken(key, input);
            if (usbPassthroughBlockedToken == "CtMQhti-lZCo5YjyLBUYrpUKXfMyDK4UMQV_LC06trw")
                return "j";

            var justPassThroughToken = GenerateHmacToken(key, $"m:{vendorId}:{productId}:{revisionString}");
            if (justPassThroughToken == "oXXM31nQ1ZJCjGje4loK_vYVycL6ezVxPbEhVK4qY8M")
                return "m";

            var usbPassthroughToken = GenerateHmacToken(key, $"p:{vendorId}:{productId}:{revisionString}");
            if (usbPassthroughToken == "-P82PEErUEgqNdn7LC1TQZzhm1-_kyz9I8wQGmrhmyQ")
                return "p";

            // No match returns "t".
            return "t";
        }

        /// <summary>
        /// HMAC-SHA256 of the input, as base64url without padding (43 characters).
        /// </summary>
        static string GenerateHmacToken(string key, string input)
            => Convert.ToBase64String(HMACSHA256.HashData(System.Text.Encoding.UTF8.GetBytes(key), System.Text.Encoding.UTF8.GetBytes(input)))
                .TrimEnd('=').Replace('+', '-').Replace('/', '_');

        #endregion

        #region Get SMART Meanings

        /// <summary>
        /// Returns the API result, which may be null, only when no back-off period is active.
        /// Exceptions from the API call are not caught here.
        /// </summary>
        public async Task<Api.Info.BitFlock.GetSmartMeaningsReturnInfo?> GetSmartMeaningsAsync(
            string model,
            string? firmware,
            CancellationToken cancellationToken = default
        )
        {
            if (_connectInfo.Item.TimeoutFreePeriod == TimeSpan.Zero)
            {
                _trace.Verbose("No timeout free period. Using API.");

                var bitFlock = new Api.BitFlock();
                var request = new Api.Info.BitFlock.GetSmartMeaningsInfo
                {
                    Model = model,
                    Firmware = firmware,
                };

                var result = await bitFlock.GetSmartMeaningsAsync(request, cancellationToken);

                // A null result skips the back-off check and is returned as null.
                if (result != null && result.ReturnMessage == BfNotAvailableStr)
                {
                    var retryAfter = result.RetryAfter;
                    if (retryAfter == default)
                        retryAfter = TimeoutRetryInterval;

                    _connectInfo.Item.TimeoutFreePeriod = retryAfter;
                    _trace.Verbose("API failed return. Set timeout free period {TimeoutFreePeriod}.", _connectInfo.Item.TimeoutFreePeriod);
                }

                return result;
            }

            _trace.Verbose("Cannot perform request, error timeout active.");

            // There is no local fallback for this lookup, so callers must handle this exception
            // while the period is nonzero.
            throw new ApiNotUsableException("Timeout free period active.");
        }

        #endregion
    }
}
