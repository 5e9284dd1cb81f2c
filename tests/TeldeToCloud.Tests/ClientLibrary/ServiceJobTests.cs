/*
 * Covers three parts of the client library in isolation. First come the synchronization settings,
 * which resolve a type's rule from an explicit Add, then its attribute, then a default. Next comes
 * data protection, which round-trips bytes through a key ring kept in a fresh store with its
 * certificate in a temporary folder. Last comes HttpApiBase, run against a local HttpListener that
 * answers with the status code taken from the last URL segment, or not at all for 0. The HTTP
 * tests change static client settings, so their collection does not run in parallel with others.
 */
using System.Net;
using System.Net.Sockets;
using System.Security;
using System.Security.Cryptography;
using BelviRo.OmniStore;
using TeldeTo.Cloud.ClientLibrary;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Base;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using SyncSettings = TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Settings;

namespace TeldeToCloud.Tests.ClientLibraryTests;

public class SynchronizationSettingsTests
{
    [CloudSynchronizationRule(SynchronizationType = SynchronizationTypes.Multiple, SynchronizationDirection = SynchronizationDirections.OneWayToCloud,
        CloudNoLongerExistsBehavior = CloudNoLongerExistsBehaviors.RemoveLocal, ChangeThrottleText = "00:00:30")]
    class Marked { }
    class Plain { }

    [Fact]
    public void Rules_come_from_Add_then_the_attribute_then_the_default()
    {
        var settings = new SyncSettings();

        // With no rule added, GetRule reads the attribute; "00:00:30" becomes a 30-second change
        // throttle.
        var fromAttribute = settings.GetRule(typeof(Marked));
        Assert.Equal((typeof(Marked), SynchronizationTypes.Multiple, TimeSpan.FromSeconds(30)),
            (fromAttribute.ObjectType, fromAttribute.SynchronizationType, fromAttribute.ChangeThrottle));
        // One-way rules never remove local data, whatever the attribute says.
        Assert.Equal(CloudNoLongerExistsBehaviors.KeepLocal, fromAttribute.CloudNoLongerExistsBehavior);

        var fallback = settings.GetRule(typeof(Plain));
        // A type with neither an added rule nor an attribute gets a default rule of type Auto.
        Assert.Equal((typeof(Plain), SynchronizationTypes.Auto), (fallback.ObjectType, fallback.SynchronizationType));

        // A rule added for the type overrides its attribute from then on.
        settings.AddSingle<Marked>(SynchronizationConflictResolutions.LocalWins);
        var added = settings.GetRule(typeof(Marked));
        Assert.Equal((SynchronizationTypes.Single, SynchronizationConflictResolutions.LocalWins), (added.SynchronizationType, added.ConflictResolution));
        // Repeated calls return the same rule instance, not a new one built each time.
        Assert.Same(added, settings.GetRule(typeof(Marked)));
    }

    [Fact]
    public void Add_refuses_a_second_rule_or_one_without_a_type_and_temporary_types_stay_unique()
    {
        var settings = new SyncSettings();
        settings.AddMultiple<Plain>();

        Assert.Throws<ArgumentException>(() => settings.AddSingle<Plain>());
        // A rule without an ObjectType cannot be keyed by type, so Add refuses it.
        Assert.Throws<ArgumentException>(() => settings.Add(new SynchronizationRule()));

        // AddTemporaryType returns the settings so calls chain; the duplicate Plain is dropped and
        // the first-added order is kept.
        settings.AddTemporaryType(typeof(Plain)).AddTemporaryType(typeof(Plain)).AddTemporaryType(typeof(Marked));
        Assert.Equal([typeof(Plain), typeof(Marked)], settings.EnumerateTemporaryTypes());
    }
}

public class DataProtectionTests : IDisposable
{
    readonly DirectoryInfo _keys = Directory.CreateTempSubdirectory("dp-keys-");

    /// <summary>
    /// xUnit builds a new instance per test, so each test gets a fresh store and its own key folder
    /// in the static Main.
    /// </summary>
    public DataProtectionTests()
    {
        Main.Store = Store.Create(true, false);
        Main.Setup.DataProtectionCertificateDirectory = _keys;
    }

    public void Dispose() => _keys.Delete(true);

    [Fact]
    public void Protected_data_comes_back_only_for_its_purpose()
    {
        var secret = "refresh-token"u8.ToArray();

        var protectedBytes = secret.ProtectData("Tokens");

        Assert.NotEqual(secret, protectedBytes);
        Assert.Equal(secret, protectedBytes.UnprotectData("Tokens"));
        // The key ring lives in the store, its key encrypted with the certificate in the key folder.
        Assert.Single(Main.Store.GetObjects<DataProtectionKeyInfo>());
        Assert.True(File.Exists(Path.Join(_keys.FullName, "data-protection.pfx")));

        // The purpose is part of the key derivation, so bytes protected for "Tokens" cannot be
        // read with another purpose.
        Assert.ThrowsAny<CryptographicException>(() => protectedBytes.UnprotectData("Other"));
    }
}

/// <summary>
/// DisableParallelization keeps other collections from running during these tests, since the
/// timeout test changes a static setting and rebuilds the shared HttpClient.
/// </summary>
[CollectionDefinition(nameof(HttpApiBaseTests), DisableParallelization = true)]
[Collection(nameof(HttpApiBaseTests))]
public class HttpApiBaseTests : IDisposable
{
    public class Reply { public string? Name { get; set; } }

    class LocalApi(Uri baseUri) : HttpApiBase
    {
        protected override Uri BaseUri => baseUri;

        public Task<Reply> GetAsync(string path, NotFoundBehavior notFound)
            => RequestBlockAsync(HttpMethod.Get, GetFullUrl(path),
                request => GetJsonResponseAsync<Reply>(request), notFound);
    }

    readonly HttpListener _listener = new();
    readonly LocalApi _api;
    int _hits;

    public HttpApiBaseTests()
    {
        // Port 0 gets a free port from the OS; the probe is stopped so HttpListener can take that
        // port in its prefix.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        var port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        var prefix = $"http://localhost:{port}/";
        _listener.Prefixes.Add(prefix);
        _listener.Start();
        _api = new LocalApi(new Uri(prefix + "Api"));
        _ = Task.Run(Serve);
    }

    async Task Serve()
    {
        while (_listener.IsListening)
        {
            HttpListenerContext context;
            try { context = await _listener.GetContextAsync(); } catch { return; }
            Interlocked.Increment(ref _hits);
            // The last URL segment is the status to answer, for example "/404" gives 404; only 200
            // carries the JSON body.
            var status = int.Parse(context.Request.Url!.Segments[^1]);
            // For 0 no response is sent and the context is left open, so the client waits until
            // its own timeout ends the request.
            if (status == 0)
                continue;
            context.Response.StatusCode = status;
            if (status == 200)
                await context.Response.OutputStream.WriteAsync("{\"Name\":\"disk\"}"u8.ToArray());
            context.Response.Close();
        }
    }

    public void Dispose() => _listener.Close();

    [Fact]
    public async Task A_reply_is_read_and_not_found_is_null_only_when_asked()
    {
        Assert.Equal("disk", (await _api.GetAsync("/200", HttpApiBase.NotFoundBehavior.ThrowException)).Name);
        // With ReturnNull a 404 becomes null; with ThrowException it surfaces as
        // HttpRequestException carrying the status.
        Assert.Null(await _api.GetAsync("/404", HttpApiBase.NotFoundBehavior.ReturnNull));

        var ex = await Assert.ThrowsAsync<HttpRequestException>(() => _api.GetAsync("/404", HttpApiBase.NotFoundBehavior.ThrowException));
        Assert.Equal(HttpStatusCode.NotFound, ex.StatusCode);
    }

    [Theory]
    [InlineData(401, typeof(SecurityException))]
    [InlineData(403, typeof(HttpRequestException))]
    public async Task Error_replies_are_mapped_and_not_retried(int status, Type expected)
    {
        var ex = await Assert.ThrowsAnyAsync<Exception>(() => _api.GetAsync("/" + status, HttpApiBase.NotFoundBehavior.ReturnNull));

        Assert.IsType(expected, ex);
        // _hits starts at zero for each test instance, so one hit shows the error reply was not
        // retried.
        Assert.Equal(1, _hits);
    }

    [Fact]
    public async Task A_hang_ends_as_a_timeout_when_run_as_the_troubleshoot_service_runs_it()
    {
        // The HttpClient timeout, shortened here from 60 s, ends a hang as a cancellation.
        TeldeTo.Cloud.ClientLibrary.Settings.Http_ConnectionTimeoutMS = 500;
        // The timeout is applied only when the client is created, so it is rebuilt after the
        // setting changes.
        HttpApiBase.CreateHttpClient();
        try
        {
            await Assert.ThrowsAsync<TimeoutException>(() =>
                Task.Factory.FromParallelAsync(() => _api.GetAsync("/0", HttpApiBase.NotFoundBehavior.ThrowException)));
        }
        finally
        {
            // The usual 60-second timeout is restored and the client rebuilt, so later tests do
            // not keep the 500 ms limit.
            TeldeTo.Cloud.ClientLibrary.Settings.Http_ConnectionTimeoutMS = 60000;
            HttpApiBase.CreateHttpClient();
        }
    }
}
