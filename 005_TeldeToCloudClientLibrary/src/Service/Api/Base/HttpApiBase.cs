/*
 * Provides a base for HTTP API clients that build URLs and request bodies, send them through one
 * process-wide HttpClient, and turn responses into JSON, BSON or empty results. A subclass
 * supplies BaseUri and builds a URL with GetFullUrl or FormatFullUrl. It then calls RequestBlock
 * or RequestBlockAsync with a callback that fills the request (SendJson, PostFormUrlEncoded or
 * SendFormMultipart) and reads the reply with a Get...Response method. RequestBlock builds a fresh
 * request for each attempt, maps 401 and optionally 404 results, and lets RequestBlockErrorControl
 * retry connection failures and throttling. A static unavailable window shared by all instances
 * blocks new request blocks for 15 minutes after throttling persists.
 */
using CyriLio.Extensions;
using CyriLio.IO;

using Newtonsoft.Json;
using Newtonsoft.Json.Bson;

using Serilog;

using TeldeTo.Cloud.ClientLibrary.Extensions;

using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Security;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web;

namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Base;

public abstract class HttpApiBase
{
    #region Static

    /// <summary>
    /// Static logger tagged with HttpApiBase as its context, shared by every instance.
    /// </summary>
    private static readonly ILogger _trace = Log.Logger.ForContext<HttpApiBase>();

    /// <summary>
    /// Settings handed to the BSON serializer; null gives Newtonsoft's defaults. The JSON helpers
    /// call JsonConvert directly and do not read this field.
    /// </summary>
    private JsonSerializerSettings _jsonSettings;

    /// <summary>
    /// Lazily filled caches for the values fed into the User-Agent format string in CreateRequest.
    /// </summary>
    private string _applicationName;
    private string _applicationVersion;
    private string _osVersion;

    /// <summary>
    /// Client and handler are kept as a pair so CreateHttpClient can dispose both when replacing
    /// them. Before the static constructor runs, both items are null.
    /// </summary>
    private static (HttpClient, SocketsHttpHandler) _sharedClientHandler;

    static HttpApiBase()
    {
        // Runs once per process before any static member is used, so Client is never read before
        // the first client exists.
        CreateHttpClient();
    }

    /// <summary>
    /// Length of the window during which RequestBlockCheckUnavailable refuses requests once
    /// throttling retries are exhausted.
    /// </summary>
    private static readonly TimeSpan DefaultUnavailableInterval = TimeSpan.FromMinutes(15);
    /// <summary>
    /// Guards _unavailableStart and _unavailableInterval, which are written from error handling on
    /// any thread and read before every request block.
    /// </summary>
    private static object _unavailableLock = new object();
    /// <summary>
    /// Null means requests are allowed; non-null marks when the unavailable window began.
    /// </summary>
    private static Stopwatch _unavailableStart;
    private static TimeSpan _unavailableInterval;

    #endregion

    /// <summary>
    /// Source of the 0–999 ms jitter added to retry delays.
    /// </summary>
    private Random _rand = new Random();

    /// <summary>
    /// Only controls whether status-code failures are logged at warning level; retries and the
    /// unavailable window happen regardless.
    /// </summary>
    public bool TraceWarningOnHttpProtocolException { get; set; } = true;

    /// <summary>
    /// The base URI of the API.
    /// </summary>
    protected abstract Uri BaseUri { get; }
    /// <summary>
    /// Override the default HttpCompression setting.
    /// </summary>
    protected bool? UseHttpCompressionOverride { get; set; }

    protected HttpApiBase(JsonSerializerSettings jsonSettings = null)
    {
        _jsonSettings = jsonSettings;
    }

    protected virtual string GetFullUrl(string relativeUrl)
    {
        return this.BaseUri.GetLeftPart(UriPartial.Path).TrimEnd('/', '\\') + "/" + relativeUrl.TrimStart('/', '\\');
    }

    protected virtual string FormatFullUrl(string fullUrl, Action<IArgumentsSetupActions> setupArguments)
    {
        // UrlEncode makes Arguments a collection whose ToString emits an encoded query string such
        // as "a=1&b=x+y".
        var argumentsSetup = new ArgumentsSetup(ArgumentsSetup.EncodingTypes.UrlEncode);

        if (!Uri.TryCreate(fullUrl, UriKind.Absolute, out var uri))
            throw new ArgumentException("URL is not a valid URI.");

        // Existing query pairs are copied in first, so the callback's additions come after them.
        // An existing key gets extra values rather than being replaced.
        if (!string.IsNullOrEmpty(uri.Query))
        {
            var query = HttpUtility.ParseQueryString(uri.Query);
            argumentsSetup.Arguments.Add(query);
        }

        // The callback adds its name/value pairs; a null callback throws here.
        setupArguments(argumentsSetup);

        var newUrl = uri.GetLeftPart(UriPartial.Path);
        var newArguments = argumentsSetup.Arguments.ToString();

        if (!string.IsNullOrEmpty(newArguments))
            newUrl += "?" + newArguments;

        if (!string.IsNullOrEmpty(uri.Fragment))
            newUrl += uri.Fragment;

        return newUrl;
    }

    /// <summary>
    /// Percent encodes the given string for use in a URL.
    /// </summary>
    protected string PercentEncode(string urlPart)
    {
        // Spaces become "+" and reserved characters such as "/" become %XX, so the result fits a
        // query value rather than a path.
        return HttpUtility.UrlEncode(urlPart);
    }

    /// <summary>
    /// Percent encodes the given string for use in a URL's path but leaves the slashes intact.
    /// </summary>
    protected string PercentEncodeUrlPath(string urlPath)
    {
        // The order of replacements matters: "+" from spaces must become %20 before "%2b" is
        // turned back into a literal "+". Example: "a b/c+d" encodes to "a+b%2fc%2bd", then
        // becomes "a+b/c%2bd", then "a%20b/c%2bd", and finally "a%20b/c+d". Null input gives "".
        return (HttpUtility.UrlEncode(urlPath) ?? "")
            .Replace("%2f", "/")
            .Replace("%2F", "/")
            .Replace("+", "%20")
            .Replace("%2b", "+")
            .Replace("%2B", "+");
    }

    protected virtual void PostFormUrlEncoded(HttpRequestMessage request, Action<IArgumentsSetupActions> setupPostArguments)
    {
        var argumentsSetup = new ArgumentsSetup(ArgumentsSetup.EncodingTypes.UrlEncode);
        setupPostArguments(argumentsSetup);

        // Each value of a multi-valued key becomes its own pair, so a=1 and a=2 are both posted. A
        // key with no values contributes nothing.
        request.Content = new FormUrlEncodedContent(
            from key in argumentsSetup.Arguments.AllKeys
            from value in argumentsSetup.Arguments.GetValues(key) ?? []
            select new KeyValuePair<string, string>(key, value));
    }

    protected virtual void SendFormMultipart(HttpRequestMessage request, Action<IPostMultipartSetupActions> setupPostMultipart = null)
    {
        // The callback may be null, which yields an empty multipart body.
        var setup = new PostMultipartSetup();

        if (setupPostMultipart != null)
            setupPostMultipart(setup);

        var content = new MultipartFormDataContent();

        // Plain arguments go first, as string parts whose names are wrapped in double quotes.
        foreach (var key in setup.Arguments.AllKeys)
        {
            foreach (var value in setup.Arguments.GetValues(key) ?? new string[] { })
                content.Add(new StringContent(value), '"' + key + '"');
        }

        // JSON objects are added as unnamed application/json parts, serialized with JsonConvert
        // defaults.
        foreach (var obj in setup.JsonObjects)
        {
            var jsonStr = JsonConvert.SerializeObject(obj);
            content.Add(new StringContent(jsonStr, Encoding.UTF8, @"application/json"));
        }

        // Files come last as octet-stream parts. A file attached without a name becomes an unnamed
        // part, and its file name is not sent.
        foreach (var attachedFile in setup.AttachedFiles)
        {
            var streamContent = new StreamContent(attachedFile.SeekableFileData);
            streamContent.Headers.ContentType = new MediaTypeHeaderValue(@"application/octet-stream");
            if (attachedFile.Name == null)
                content.Add(streamContent);
            else
                content.Add(streamContent, attachedFile.Name, attachedFile.FileName);
        }

        // The multipart content reads the attached streams when the request is sent, so they must
        // stay open until then.
        request.Content = content;
    }

    protected virtual void SendJson(HttpRequestMessage request, object jsonObject, Func<string, string> jsonFilter = null)
    {
        // A null body is sent as "{}" rather than as an empty payload.
        if (jsonObject == null)
            jsonObject = new { };

        if (jsonFilter == null)
            jsonFilter = (str) => str;

        var jsonStr = JsonConvert.SerializeObject(jsonObject);
        // The filter sees the finished JSON text and may rewrite it before it is wrapped as UTF-8
        // application/json content.
        jsonStr = jsonFilter(jsonStr);

        request.Content = new StringContent(jsonStr, Encoding.UTF8, "application/json");
    }

    protected string ApplicationName
    {
        get
        {
            if (_applicationName == null)
            {
                // Uses the assembly that contains this code, so subclasses in other assemblies
                // still report this library's name. The value is cached per instance after the
                // first read.
                _applicationName = Assembly.GetExecutingAssembly()
                    .GetName()
                    .Name;
            }
            return _applicationName;
        }
    }

    protected string ApplicationVersion
    {
        get
        {
            if (_applicationVersion == null)
            {
                // A null version is cached as null, so it is looked up again on the next read.
                _applicationVersion = Assembly.GetExecutingAssembly()
                    .GetName()
                    .Version
                    ?.ToString();
            }
            return _applicationVersion;
        }
    }

    protected string OsVersion
    {
        get
        {
            if (_osVersion == null)
            {
                _osVersion = Environment.OSVersion.ToString();
            }
            return _osVersion;
        }
    }

    private static HttpClient Client => _sharedClientHandler.Item1;

    /// <summary>
    /// Replaces the shared client used by every instance; requests started afterwards use the new
    /// one.
    /// </summary>
    public static void CreateHttpClient()
    {
        // Kept so it can be disposed after the new pair is published. On the first call, from the
        // static constructor, both items are null, hence the null-conditional calls.
        var oldClient = _sharedClientHandler;

        var handler = new SocketsHttpHandler()
        {
            PooledConnectionLifetime = TimeSpan.FromMinutes(5),
            PooledConnectionIdleTimeout = TimeSpan.FromMinutes(1),

            AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate,
        };

        var client = new HttpClient(handler)
        {
            Timeout = TimeSpan.FromMilliseconds(Settings.Http_ConnectionTimeoutMS),
        };

        _sharedClientHandler = (client, handler);

        // Dispose failures are logged and swallowed because the new client is already in place.
        try
        {
            oldClient.Item1?.Dispose();
            oldClient.Item2?.Dispose();
        }
        catch (Exception ex)
        {
            _trace.Warning(ex, "Unable to dispose of old HttpClient and Handler.");
        }
    }

    protected virtual HttpRequestMessage CreateRequest(HttpMethod method, string fullUrl)
    {
        var request = new HttpRequestMessage(method, fullUrl);

        // Settings.Http_UserAgent is a format string that may use {0} for name, {1} for version
        // and {2} for OS. An empty value or the literal text "null" sends no User-Agent.
        if (!string.IsNullOrEmpty(Settings.Http_UserAgent) && Settings.Http_UserAgent != "null")
        {
            request.Headers.UserAgent.ParseAdd(
                string.Format(Settings.Http_UserAgent, ApplicationName, ApplicationVersion, OsVersion));
        }

        // Asks every intermediary neither to serve nor to keep a cached copy.
        request.Headers.CacheControl = new CacheControlHeaderValue()
        {
            NoCache = true,
            NoStore = true,
        };

        if (Settings.Http_Legacy10)
            request.Version = HttpVersion.Version10;

        // This helps in cases where we upload large files
        // - Disable .NET from sending us a Expect100Continue + Wait
        // - Instead, let the client send 'HOST, CONTENT-RANGE, CONTENT-TYPE' before the payload
        request.Headers.ExpectContinue = false;

        // The hook runs last, so a subclass can add or override any header set above.
        CreatedRequest(request);

        return request;
    }

    protected virtual void CreatedRequest(HttpRequestMessage request)
    {
    }

    protected virtual void RequestBlock(HttpMethod method, string fullUrl, Action<HttpRequestMessage> action, NotFoundBehavior notFoundBehavior = NotFoundBehavior.ThrowException)
    {
        // Returns a dummy non-null object because the generic version uses null as the 404
        // ReturnNull result.
        RequestBlock<object>(method, fullUrl,
            request =>
            {
                action(request);
                return new object();
            },
            notFoundBehavior);
    }

    protected virtual async Task RequestBlockAsync(HttpMethod method, string fullUrl, Func<HttpRequestMessage, Task> func, NotFoundBehavior notFoundBehavior = NotFoundBehavior.ThrowException)
    {
        await RequestBlockAsync<object>(method, fullUrl,
            async request =>
            {
                await func(request);
                return new object();
            },
            notFoundBehavior);
    }

    protected virtual TResponse RequestBlock<TResponse>(HttpMethod method, string fullUrl, Func<HttpRequestMessage, TResponse> func, NotFoundBehavior notFoundBehavior = NotFoundBehavior.ThrowException) where TResponse : class
    {
        // Checked once, before the retry loop. An open unavailable window therefore fails at once
        // with a 503 HttpRequestException, and this call does not retry it.
        RequestBlockCheckUnavailable();

        TResponse response = BelviRo.Actions.RetryBlock.Run(() =>
        {
            try
            {
                // A new request is built on each attempt because an HttpRequestMessage cannot be
                // sent twice. It is disposed as soon as func returns, so func must finish reading
                // before then.
                using var request = CreateRequest(method, fullUrl);
                return func(request);
            }
            catch (HttpRequestException ex)
            {
                if (ex.StatusCode != null)
                {
                    var statusCode = ex.StatusCode.Value;
                    // The hook's result decides only the 401 and 404 mapping below;
                    // RequestBlockErrorControl still sees the exception's original status code.
                    statusCode = OverrideHttpRequestExceptionStatusCode(statusCode, ex, ex.InnerException as HttpProtocolException);

                    // A 401 becomes a SecurityException. The error control does not treat that as
                    // an HttpRequestException, so it gets no backoff or throttle handling.
                    if (statusCode == HttpStatusCode.Unauthorized)
                        throw new SecurityException("Unauthorized access.", ex);
                    else if (statusCode == HttpStatusCode.NotFound && notFoundBehavior == NotFoundBehavior.ReturnNull)
                        return null;
                }
                // Rethrown unchanged so RequestBlockErrorControl can inspect it and decide on a
                // retry.
                throw;
            }
        },
            RequestBlockErrorControl);

        return response;
    }

    protected virtual async Task<TResponse> RequestBlockAsync<TResponse>(HttpMethod method, string fullUrl, Func<HttpRequestMessage, Task<TResponse>> func, NotFoundBehavior notFoundBehavior = NotFoundBehavior.ThrowException) where TResponse : class
    {
        // Follows the same sequence as RequestBlock<TResponse> but awaits func. The retry delays
        // in the error control are Thread.Sleep calls, so they still block the thread.
        RequestBlockCheckUnavailable();

        TResponse response = await BelviRo.Actions.RetryBlock.RunAsync(async () =>
        {
            try
            {
                using var request = CreateRequest(method, fullUrl);
                return await func(request);
            }
            catch (HttpRequestException ex)
            {
                if (ex.StatusCode != null)
                {
                    var statusCode = ex.StatusCode.Value;
                    statusCode = OverrideHttpRequestExceptionStatusCode(statusCode, ex, ex.InnerException as HttpProtocolException);

                    if (statusCode == HttpStatusCode.Unauthorized)
                        throw new SecurityException("Unauthorized access.", ex);
                    else if (statusCode == HttpStatusCode.NotFound && notFoundBehavior == NotFoundBehavior.ReturnNull)
                        return null;
                }
                throw;
            }
        },
            RequestBlockErrorControl);

        return response;
    }

    /// <summary>
    /// Closes the window lazily: the first check after the interval has elapsed clears
    /// _unavailableStart and lets the request through.
    /// </summary>
    private static void RequestBlockCheckUnavailable()
    {
        lock (_unavailableLock)
        {
            if (_unavailableStart != null)
            {
                if (_unavailableStart.Elapsed < _unavailableInterval)
                    throw new HttpRequestException(HttpRequestError.Unknown, null, null, HttpStatusCode.ServiceUnavailable);
                else
                    _unavailableStart = null;
            }
        }
    }

    /// <summary>
    /// Decides retries: it sets ShouldRetry and sleeps before returning, and leaves ShouldRetry
    /// untouched when it gives up.
    /// </summary>
    private void RequestBlockErrorControl(BelviRo.Actions.RetryBlock.RetryControl<Exception> control)
    {
        if (control.Exception is HttpRequestException ex)
        {
            // No status code means no HTTP response arrived, for example after a DNS, connect or
            // timeout failure.
            if (ex.StatusCode == null)
            {
                // Couldn't connect to the server, let's have some backoff retries.
                if (control.FailureCount <= 3)
                {
                    // Exponential backoff for the first three failures: 1 → 1000 ms, 2 → 2000 ms,
                    // 3 → 4000 ms, each plus 0–999 ms of jitter. A fourth failure is not retried
                    // here.
                    var delayTimeMS = (int)Math.Pow(2, control.FailureCount - 1) * 1000;
                    delayTimeMS += _rand.Next(0, 1000);

                    _trace.Warning(
                        "HTTP request error (Error={error}), waiting {ms:#,0}ms and retrying.",
                        ex.HttpRequestError, delayTimeMS);

                    control.ShouldRetry = true;
                    System.Threading.Thread.Sleep(delayTimeMS);
                }
            }
            else
            {
                // A 403 is logged at verbose level only, and a 503 gets its own message.
                if (TraceWarningOnHttpProtocolException)
                {
                    if (ex.StatusCode == HttpStatusCode.ServiceUnavailable)
                        _trace.Warning("Server is temporarily unavailable due to either high load or maintenance. HTTP request exception (Code={code}).",
                        ex.StatusCode);
                    else if (ex.StatusCode == HttpStatusCode.Forbidden)
                    {
                        // We don't want all this logged on the production server!
                        _trace.Verbose("HTTP request exception (Code={code}).",
                        ex.StatusCode);
                    }
                    else
                        _trace.Warning("HTTP request exception (Code={code}).",
                            ex.StatusCode);
                }

                int retryInSecond = 0;
                // Only 429 and 503 are retried; other status codes fall through with ShouldRetry
                // unset.
                if (ex.StatusCode == HttpStatusCode.TooManyRequests || ex.StatusCode == HttpStatusCode.ServiceUnavailable)
                {
                    // Retry-After is read only when the inner exception carries the response
                    // headers. Only the delta-seconds form is used; a date form is ignored.
                    if (ex.InnerException is HttpResponseException responseException)
                    {
                        var headers = responseException.HttpResponseHeaders;
                        if (headers.RetryAfter?.Delta != null)
                        {
                            // This response contains Retry-After
                            // https://www.rfc-editor.org/rfc/rfc7231#section-7.1.3
                            retryInSecond = (int)headers.RetryAfter.Delta.Value.TotalSeconds;
                        }
                    }

                    if (control.FailureCount <= 3)
                    {
                        // Server is throttling us...
                        int delayMS = control.FailureCount * 60000;

                        // A server hint of 1–300 seconds is honoured; for example, Retry-After 30
                        // gives thirty 1-second sleeps, then up to 999 ms of jitter. A hint of 0
                        // or above 300 falls back to the linear delay.
                        if (retryInSecond > 0 && retryInSecond <= 300)
                        {
                            _trace.Information("Server is throttling us, waiting recommended {ms:#,0}ms and retrying.",
                                1000 * retryInSecond
                            );

                            control.ShouldRetry = true;

                            // Break it up into seconds so the thread can quickly break from this
                            // wait if the app shuts down.
                            for (int i = 0; i < retryInSecond; ++i)
                                System.Threading.Thread.Sleep(1000);

                            System.Threading.Thread.Sleep(_rand.Next(0, 1000));
                        }
                        else
                        {
                            delayMS += _rand.Next(0, 1000);

                            _trace.Information("Server is throttling us, waiting {ms:#,0}ms and retrying.", delayMS);

                            control.ShouldRetry = true;

                            System.Threading.Thread.Sleep(delayMS);
                        }
                    }
                    else
                    {
                        // A fourth throttled failure is not retried. It opens the shared 15-minute
                        // window, so the next RequestBlock on any instance fails fast with 503.
                        lock (_unavailableLock)
                        {
                            _unavailableStart = Stopwatch.StartNew();
                            _unavailableInterval = DefaultUnavailableInterval;
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// Hook that lets subclasses reclassify a failure, for example so a different code is treated
    /// as 401 or 404; the default keeps the code as it is.
    /// </summary>
    protected virtual HttpStatusCode OverrideHttpRequestExceptionStatusCode(HttpStatusCode statusCode, HttpRequestException exception, HttpProtocolException httpProtocolException)
    {
        return statusCode;
    }

    /// <summary>
    /// Does the request and parses the response as JSON. It also sets up default exception handling.
    /// </summary>
    protected virtual T GetJsonResponse<T>(
        HttpRequestMessage request,
        Func<string, string> jsonFilter = null,
        CancellationToken cancellationToken = default
    )
    {
        // Sends synchronously on the shared client, and EnsureSuccess checks the status before any
        // body is read.
        using var responseMsg = _sharedClientHandler.Item1.Send(request, cancellationToken)
            .EnsureSuccess();

        return GetJsonResponse<T>(responseMsg, jsonFilter, cancellationToken);
    }

    protected virtual T GetJsonResponse<T>(
        HttpResponseMessage response,
        Func<string, string> jsonFilter = null,
        CancellationToken cancellationToken = default
    )
    {
        // The whole body is read as text, passed through the filter, and then deserialized with
        // JsonConvert defaults.
        using var stream = response.Content.ReadAsStream(cancellationToken);
        using var streamReader = new StreamReader(stream);

        if (jsonFilter == null)
            jsonFilter = (str) => str;

        return JsonConvert.DeserializeObject<T>(jsonFilter(streamReader.ReadToEnd()));
    }

    protected virtual async Task<T> GetJsonResponseAsync<T>(
        HttpRequestMessage request,
        Func<string, string> jsonFilter = null,
        Action<HttpResponseMessage> responseSuccessCheck = null,
        CancellationToken cancellationToken = default
    )
    {
        // Callers can replace the success check, for instance to accept a status that
        // EnsureSuccess would reject.
        if (responseSuccessCheck == null)
            responseSuccessCheck = (res => res.EnsureSuccess());

        using var responseMsg = await _sharedClientHandler.Item1.SendAsync(request, cancellationToken);
        responseSuccessCheck(responseMsg);
        return await GetJsonResponseAsync<T>(responseMsg, jsonFilter, cancellationToken);
    }

    protected virtual async Task<T> GetJsonResponseAsync<T>(
        HttpResponseMessage response,
        Func<string, string> jsonFilter = null,
        CancellationToken cancellationToken = default
    )
    {
        // The stream and reader are disposed here; the response itself is disposed by the caller
        // or by the request overload.
        await using var stream = await response.Content.ReadAsStreamAsync(cancellationToken);
        using var streamReader = new StreamReader(stream);

        if (jsonFilter == null)
            jsonFilter = (str) => str;

        return JsonConvert.DeserializeObject<T>(jsonFilter(await streamReader.ReadToEndAsync(cancellationToken)));
    }

    /// <summary>
    /// Does the request and parses the response as BSON.
    /// </summary>
    protected virtual T GetBsonResponse<T>(HttpRequestMessage request, CancellationToken cancellationToken = default)
    {
        using var responseMsg = Client.Send(request, cancellationToken).EnsureSuccess();
        return GetBsonResponse<T>(responseMsg, cancellationToken);
    }

    protected virtual T GetBsonResponse<T>(HttpResponseMessage response, CancellationToken cancellationToken = default)
    {
        // Unlike the JSON helpers, BSON deserialization uses the settings passed to the
        // constructor.
        var serializer = JsonSerializer.CreateDefault(_jsonSettings);

        using var stream = response.Content.ReadAsStream(cancellationToken);
        // The reader leaves the stream open, so the using declaration above remains its only
        // owner.
        using var reader = GetBsonResponseReader(stream);

        return serializer.Deserialize<T>(reader);
    }

    /// <summary>
    /// Lets a caller send on a client of its own instead of the shared one.
    /// </summary>
    protected virtual object GetBsonResponse(HttpClient client, HttpRequestMessage request, CancellationToken cancellationToken = default)
    {
        using var responseMsg = client.Send(request, cancellationToken).EnsureSuccess();
        return GetBsonResponse(responseMsg, cancellationToken);
    }

    protected virtual object GetBsonResponse(HttpResponseMessage response, CancellationToken cancellationToken = default)
    {
        var serializer = JsonSerializer.CreateDefault(_jsonSettings);

        using var stream = response.Content.ReadAsStream(cancellationToken);
        using var reader = GetBsonResponseReader(stream);

        // Without a target type, Newtonsoft returns its own token objects, such as JObject, for
        // the document.
        return serializer.Deserialize(reader);
    }

    protected virtual JsonReader GetBsonResponseReader(Stream stream)
    {
        return new BsonDataReader(stream)
        {
            CloseInput = false, // Stream will be closed by caller
        };
    }

    /// <summary>
    /// Leaves body handling entirely to responseFunc; the response is disposed when it returns.
    /// </summary>
    protected virtual T GetBlankResponse<T>(HttpRequestMessage request, Func<HttpResponseMessage, T> responseFunc, CancellationToken cancellationToken = default)
    {
        using var responseMsg = Client.Send(request, cancellationToken).EnsureSuccess();
        return responseFunc(responseMsg);
    }

    protected virtual void GetBlankResponse(
        HttpRequestMessage request,
        Action<HttpResponseMessage> responseAction = null,
        CancellationToken cancellationToken = default
    )
    {
        // With an action, the body is left to it; without one, the body must be empty.
        if (responseAction != null)
        {
            using var responseMsg = Client.Send(request, cancellationToken)
                .EnsureSuccess();
            responseAction(responseMsg);
        }
        else
        {
            using var responseMsg = Client.Send(request, cancellationToken)
                .EnsureSuccess();
            GetBlankResponse(responseMsg, cancellationToken);
        }
    }

    protected virtual void GetBlankResponse(HttpResponseMessage response, CancellationToken cancellationToken = default)
    {
        using var stream = response.Content.ReadAsStream(cancellationToken);
        using var streamReader = new StreamReader(stream);
        var strBlank = streamReader.ReadToEnd();
        // Whitespace-only bodies count as blank; any other text throws, with the body in the
        // message.
        if (!string.IsNullOrWhiteSpace(strBlank))
            throw new Exception("Expected blank response, got: " + strBlank);
    }

    protected virtual void GetAnyResponse(HttpRequestMessage request, CancellationToken cancellationToken = default)
    {
        // Only the status is checked; the body is discarded along with the response.
        using var responseMsg = Client.Send(request, cancellationToken).EnsureSuccess();
    }

    /// <summary>
    /// Collects name/value pairs from setup callbacks for FormatFullUrl and PostFormUrlEncoded,
    /// both of which use UrlEncode.
    /// </summary>
    private class ArgumentsSetup : IArgumentsSetupActions
    {
        public enum EncodingTypes
        {
            None = 0,
            UrlEncode = 1,
        }

        public ArgumentsSetup(EncodingTypes encodingType)
        {
            switch (encodingType)
            {
                case EncodingTypes.None:
                    this.Arguments = new NameValueCollection();
                    break;
                case EncodingTypes.UrlEncode:
                    // ParseQueryString on an empty string returns an empty collection whose
                    // ToString produces an encoded query string.
                    this.Arguments = HttpUtility.ParseQueryString(string.Empty);
                    break;
                default:
                    // Guards against enum values cast from integers that match no defined member.
                    throw new ArgumentException("Unknown URL encoding method.");
            }
        }

        public NameValueCollection Arguments { get; }

        public void Add(string name, string value)
        {
            this.Arguments.Add(name, value);
        }
    }

    /// <summary>
    /// Collects multipart parts from a setup callback for SendFormMultipart, which reads Arguments,
    /// JsonObjects and AttachedFiles.
    /// </summary>
    private class PostMultipartSetup : IPostMultipartSetupActions
    {
        public string Method { get; set; } = @"POST";

        public bool AllowWriteStreamBuffering { get; set; }

        public NameValueCollection Arguments { get; private set; } = new NameValueCollection();

        public List<object> JsonObjects = new List<object>();

        public List<AttachedFile> AttachedFiles { get; private set; } = new List<AttachedFile>();

        public PostMultipartSetup()
        {
        }

        /// <summary>
        /// Wraps a file part in a seekable stream so its content can be read from position 0;
        /// disposal goes through DisposableSafe.
        /// </summary>
        public class AttachedFile : BelviRo.Disposable.IDisposableSafe
        {
            private BelviRo.Disposable.DisposableSafe _disposableSafe;

            public string Name { get; private set; }
            public string FileName { get; private set; }
            public Stream SeekableFileData { get; private set; }
            public long? FileLength { get; private set; }

            public AttachedFile(string name, string fileName, Stream fileData, long? fileLength = null)
            {
                _disposableSafe = new(this);

                this.Name = name;
                this.FileName = fileName;

                // A non-seekable source must state its length; it is copied into memory in 1 MiB
                // chunks and rewound to the start. A seekable source is wrapped as a segment from
                // offset 0, using the given length or else the whole stream.
                if (!fileData.CanSeek)
                {
                    if (fileLength == null)
                        throw new ArgumentException("File length is required when the file data stream can't seek.", "fileLength");

                    var memStream = new MemoryStream();
                    fileData.CopyTo(memStream, 1024 * 1024, fileLength.Value);
                    memStream.Position = 0;
                    this.SeekableFileData = memStream;
                }
                else
                    this.SeekableFileData = new StreamSegment(fileData, 0,
                        fileLength ?? fileData.Length);

                // Stays null when no length was passed, even for a seekable source whose length is
                // known.
                this.FileLength = fileLength;
            }

            public void DisposeManaged()
            {
                // Disposes the stream held here: either the memory copy or the segment over the
                // caller's stream.
                this.SeekableFileData.Dispose();
                this.SeekableFileData = null;
            }

            public void DisposeNative()
            {
            }

            public void Dispose()
            {
                _disposableSafe.Dispose();
            }
        }

        public void AddArgument(string name, string value)
        {
            this.Arguments.Add(name, value);
        }

        public void AddJsonObject(object obj)
        {
            this.JsonObjects.Add(obj);
        }

        public void AttachFile(string name, string fileName, Stream fileData, long? fileLength = null)
        {
            // Repeats the constructor's length check so the error comes before any copying starts.
            // Names are trimmed, and null names stay null.
            if (fileData == null)
                throw new ArgumentException("File data must be specified.", "fileData");
            else if (!fileData.CanSeek && fileLength == null)
                throw new ArgumentException("File length is required when the file data stream can't seek.", "fileLength");

            var attachedFile = new AttachedFile(
                name?.Trim(),
                fileName?.Trim(),
                fileData,
                fileLength);

            this.AttachedFiles.Add(attachedFile);
        }

        /// <summary>
        /// Unnamed variant: SendFormMultipart adds such files as parts without a name.
        /// </summary>
        public void AttachFile(Stream fileData, long? fileLength = null)
        {
            if (fileData == null)
                throw new ArgumentException("File data must be specified.", "fileData");
            else if (!fileData.CanSeek && fileLength == null)
                throw new ArgumentException("File length is required when the file data stream can't seek.", "fileLength");

            var attachedFile = new AttachedFile(
                null,
                null,
                fileData,
                fileLength);

            this.AttachedFiles.Add(attachedFile);
        }
    }

    public interface IArgumentsSetupActions
    {
        void Add(string name, string value);
    }

    public interface IPostMultipartSetupActions
    {
        string Method { get; set; }
        bool AllowWriteStreamBuffering { get; set; }

        void AddJsonObject(object obj);
        void AddArgument(string name, string value);
        void AttachFile(string name, string fileName, Stream fileData, long? fileLength = null);

        /// <summary>
        /// Attach an unnamed file to the request.
        /// </summary>
        void AttachFile(Stream fileData, long? fileLength = null);
    }

    /// <summary>
    /// Chooses whether a 404 inside a request block throws or makes the block return null.
    /// </summary>
    public enum NotFoundBehavior
    {
        ThrowException,
        ReturnNull,
    }
}

/// <summary>
/// The exception that is thrown when a HTTP response returns an unsuccessful error code.
/// </summary>
[Serializable]
class HttpResponseException : Exception
{
    /// <summary>
    /// Kept so RequestBlockErrorControl can read Retry-After from a failed response.
    /// </summary>
    public HttpResponseHeaders HttpResponseHeaders { get; private set; }

    /// <summary>
    /// Initializes a new instance of the <see cref="HttpResponseException"/> class.
    /// </summary>
    /// <param name="httpResponseMessage"></param>
    public HttpResponseException(HttpResponseMessage httpResponseMessage) : base($"HTTP response status {httpResponseMessage.StatusCode}.")
    {
        this.HttpResponseHeaders = httpResponseMessage.Headers;
    }

    public HttpResponseException(HttpResponseMessage httpResponseMessage, Exception innerException) : base($"HTTP response status {httpResponseMessage.StatusCode}.", innerException)
    {
        this.HttpResponseHeaders = httpResponseMessage.Headers;
    }
}
