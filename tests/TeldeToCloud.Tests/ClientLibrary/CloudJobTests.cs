using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using BelviRo.OmniStore;
using CyleNor.Info.Packets;
using SignalServerStandIn;
using TeldeTo.Cloud.ClientLibrary;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Service;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.DeviceIds;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using TeldeToCloud.Tests.Troubleshoot;

namespace TeldeToCloud.Tests.ClientLibraryTests;

/// <summary>
/// The client library's jobs as a host runs them (Main.Initialize, Main.Start, then its services) against the cloud
/// stand-in, started here as the submit tests start it, and the signal stand-in. Main is static: one linked client
/// serves the class; it runs in the collection that has the fixed ports to itself.
/// </summary>
[Collection("Troubleshoot program")]
public class CloudJobTests(CloudJobTests.LinkedClient client) : IClassFixture<CloudJobTests.LinkedClient>
{
    /// <summary>
    /// Upper bound for every SpinUntil below; the cloud round trips are asynchronous, so each check
    /// polls until the expected state or output appears.
    /// </summary>
    static readonly TimeSpan Wait = TimeSpan.FromSeconds(30);

    [Serializable]
    [CloudSynchronizationRule(SynchronizationType = SynchronizationTypes.Single, SynchronizationDirection = SynchronizationDirections.TwoWay)]
    public class Note : ICloudStorable
    {
        /// <summary>
        /// The setter gets a new ChangeId and raises Changed only when a handler is attached, so
        /// setting Text in an object initializer before the note is added to the store does
        /// neither.
        /// </summary>
        string? _text;
        public string? Text { get => _text; set { _text = value; if (Changed != null) { ChangeId = Guid.NewGuid(); Changed(this); } } }
        public Guid ChangeId { get; set; } = Guid.NewGuid();
        /// <summary>
        /// A fixed key means at most one Note exists in the cloud, which fits the Single rule above
        /// and is the name the dashboard edit in the store test posts to.
        /// </summary>
        public string GetCloudPersistentKey() => "JobNote";
        public string GetParentLocalPersistentKeyFromCloudPersistentKey(string cloudPersistentKey) => cloudPersistentKey;
        public object Clone() => MemberwiseClone();
        /// <summary>
        /// Keeps the event's delegate list out of serialization, since the handlers belong to the
        /// running store and not to the stored note.
        /// </summary>
        [field: NonSerialized]
        public event IStorable.ChangedEventHandler? Changed;
    }

    /// <summary>
    /// The class fixture built once for all tests here; its constructor leaves Main started and
    /// linked, and Dispose undoes every global change it made.
    /// </summary>
    public sealed class LinkedClient : IDisposable
    {
        readonly DirectoryInfo _directory = Directory.CreateTempSubdirectory("client-jobs-");
        readonly X509Certificate2 _certificate;
        internal readonly Runner Cloud;
        public readonly string Storage;
        public readonly int SignalPort;
        public readonly ConnectInfo Connect;

        public LinkedClient()
        {
            Storage = Path.Join(_directory.FullName, "storage");
            Cloud = Runner.CloudService("alice", Storage, Path.Join(_directory.FullName, "certs"),
                "--features Plus,DiskScanner --notifications Email,Pushover --bitflock-rate 1/2");
            // The stand-in's certificate is trusted for this user while the class runs (the program takes SSL_CERT_FILE).
            _certificate = X509CertificateLoader.LoadCertificateFromFile(Path.Join(_directory.FullName, "certs/cert.pem"));
            using (var root = new X509Store(StoreName.Root, StoreLocation.CurrentUser, OpenFlags.ReadWrite))
                root.Add(_certificate);
            Environment.SetEnvironmentVariable("TELDETO_CLOUD_HOST", "local");
            Directory.CreateDirectory("/var/lib/TeldeTo.Cloud.Service");
            using (var probe = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
                SignalPort = ((IPEndPoint)probe.Client.LocalEndPoint!).Port;
            // Set before Main.Start so the signal client built during start-up looks for the
            // server on the reserved port.
            CyleNor.Client.Settings.SignalServerHosts = [new DnsEndPoint("127.0.0.1", SignalPort)];
            Main.Setup.DataProtectionCertificateDirectory = _directory.CreateSubdirectory("keys");

            // Initialize must come before Start, and the store must exist before ConnectInfo can
            // be read from it on the next lines.
            Main.Initialize(Store.Create(true, false));
            Main.Start();
            Connect = Main.Store.GetFirstObject<ConnectInfo>();
            Connect.IsConnecting = true;
            Assert.True(SpinWait.SpinUntil(() => Connect.IsConnected && Main.StoreSynchronizationService.IsStarted
                && Main.AppStatesService.IsConnected && Main.MetricsService.IsConnected, Wait), Cloud.Output);
        }

        public void Dispose()
        {
            Main.Stop();
            Environment.SetEnvironmentVariable("TELDETO_CLOUD_HOST", null);
            using (var root = new X509Store(StoreName.Root, StoreLocation.CurrentUser, OpenFlags.ReadWrite))
                root.Remove(_certificate);
            Cloud.Dispose();
            _directory.Delete(true);
        }
    }

    [Fact]
    public void Link_waits_once_then_links_and_tokens_refresh()
    {
        Assert.True(SpinWait.SpinUntil(() => client.Cloud.Output.Contains("Linked "), Wait));
        var output = client.Cloud.Output;
        // The authorization wait must be logged before the link, which shows the client waited for
        // it before it was linked.
        Assert.True(output.IndexOf("waits for authorization") < output.IndexOf("Linked "), output);
        Assert.Equal("alice", client.Connect.Connected.UserName);

        var token = Main.TokenService.ApiToken;
        var before = token.AccessToken;
        // A forced refresh must return a new access token; the old one is kept so the request
        // below can try a changed copy of it.
        token.ForceRefresh();
        Assert.NotEqual(before, token.AccessToken);
        Assert.True(Main.NotificationsService.GetEnabled(force: true).EmailEnabled);

        using var http = new HttpClient();
        using var request = new HttpRequestMessage(HttpMethod.Get, "https://local.service-host.example/Api/v3/Notifications/GetEnabled");
        // Appending a character gives a token the cloud never issued, which must be refused with
        // 401 rather than accepted.
        request.Headers.Add("Authorization", "Bearer " + before + "0");
        Assert.Equal(HttpStatusCode.Unauthorized, http.Send(request).StatusCode);
    }

    [Fact]
    public void Store_sync_sends_a_local_item_and_takes_a_change_made_in_the_cloud()
    {
        // The count before the add, so the wait below sees only the upload of this note.
        var sent = Main.StoreSynchronizationService.SynchronizedToCloudCount;
        var note = new Note { Text = "written here" };
        Main.Store.AddPersistent(note);
        // The count grows once the cloud's revision is kept locally, so the cloud's edit below comes after it.
        Assert.True(SpinWait.SpinUntil(() => Main.StoreSynchronizationService.SynchronizedToCloudCount > sent, Wait));
        Assert.True(SpinWait.SpinUntil(() => client.Cloud.Output.Contains("\"Text\":\"written here\""), Wait), client.Cloud.Output);

        using var http = new HttpClient();
        var edit = http.PostAsync("https://local.service-host.example/Dashboard/Store/JobNote", new StringContent("{\"Text\":\"edited in the cloud\"}")).Result;
        Assert.Equal(HttpStatusCode.OK, edit.StatusCode);
        // Pulls the cloud's edit at once instead of waiting for the next synchronization, so the
        // assertion below can read it directly.
        Main.StoreSynchronizationService.ForceSynchronize(note);

        Assert.Equal("edited in the cloud", Main.Store.GetFirstObject<Note>().Text);
    }

    [Fact]
    public void App_state_reaches_the_cloud()
    {
        Assert.True(Main.AppStatesService.SetState(AppStatesService.Categories.Health, "JobDisk",
            new AppStatesService.KeyedValue(new { Temperature = 41 }, "41"), null));

        Assert.True(SpinWait.SpinUntil(() => client.Cloud.Output.Contains("App state Health.JobDisk") && client.Cloud.Output.Contains("{\"Temperature\":41}"), Wait), client.Cloud.Output);
    }

    [Fact]
    public void Metrics_reach_the_cloud()
    {
        Assert.True(Main.MetricsService.SendMetrics(Guid.NewGuid(), [new MetricsService.Metric(false, 7, 42L)]));

        Assert.True(SpinWait.SpinUntil(() => client.Cloud.Output.Contains("category 7 = 42"), Wait), client.Cloud.Output);
    }

    [Fact]
    public void Command_from_the_signal_server_is_handed_to_the_host_and_answered()
    {
        using var signal = new SignalServer(CyleNor.Client.Settings.AccessToken!, CyleNor.Client.Settings.RefreshToken!, client.SignalPort);
        Assert.True(SpinWait.SpinUntil(() => CyleNor.Client.Controller?.IsConnected == true, Wait));
        string? received = null;
        // The handler records the name and completes the command with a small result, which the
        // client sends back as BSON in CommandCompletePacketInfo.
        EventHandler<CommandsService.CommandEventArgs> handler = (_, e) => { received = e.CommandName; e.SetCompleted(new { Files = 3 }); };
        Main.Setup.Command_Received += handler;
        try
        {
            var command = new CommandPacketInfo { Id = Guid.NewGuid(), Name = "scan" };
            signal.Send(command);

            // The completion is matched to the command by Id, because other packets such as
            // acknowledgements and pings also land in Received.
            Assert.True(SpinWait.SpinUntil(() => signal.Received.OfType<CommandCompletePacketInfo>().Any(c => c.Id == command.Id), Wait));
            Assert.Equal("scan", received);
            Assert.NotEmpty(signal.Received.OfType<CommandCompletePacketInfo>().Single(c => c.Id == command.Id).ResultBson!);
        }
        finally
        {
            Main.Setup.Command_Received -= handler;
            // The other jobs go through the cloud API again.
            CyleNor.Client.Stop(true, true);
        }
    }

    [Fact]
    public void Notifications_come_from_the_cloud()
    {
        var enabled = Main.NotificationsService.GetEnabled(force: true);

        Assert.Equal((false, true, false, true), (enabled.SmsEnabled, enabled.EmailEnabled, enabled.TwitterEnabled, enabled.PushoverEnabled));
    }

    [Fact]
    public async Task BitFlock_backs_off_when_not_available_and_asks_again_after_the_period()
    {
        var meanings = await Main.BitFlockService.GetSmartMeaningsAsync("Disk 1", null);
        Assert.Equal("Reallocated Sectors Count", meanings!.Meanings[5].Name);

        // The stand-in answers one request in 2 s: this one is NotAvailable, and the next is not asked.
        Assert.Null(await Main.BitFlockService.LookupUsbPassthroughMethodAsync("152d", "0578", null));
        // After the NotAvailable answer the client enters a timeout-free period and stops sending
        // these requests until it ends.
        Assert.True(client.Connect.TimeoutFreePeriod > TimeSpan.Zero);
        Assert.Equal("t", await Main.BitFlockService.LookupUsbPassthroughMethodAsync("152d", "0578", null));
        Assert.True(SpinWait.SpinUntil(() => client.Cloud.Output.Contains("NotAvailable for"), Wait), client.Cloud.Output);
        // Splitting on the marker yields one more piece than there are occurrences, so after
        // Skip(1) exactly one piece must be left.
        Assert.Single(client.Cloud.Output.Split("NotAvailable for").Skip(1));

        // Once the period has run out, the next lookup is sent to the cloud again and gets the
        // cloud's real answer.
        Assert.True(SpinWait.SpinUntil(() => client.Connect.TimeoutFreePeriod == TimeSpan.Zero, Wait));
        Assert.Equal("p", await Main.BitFlockService.LookupUsbPassthroughMethodAsync("152d", "0578", null));
    }

    [Fact]
    public async Task Device_ids_are_given_found_again_and_updated()
    {
        var disk = new GetInfo { Size = 1_000_204_886_016, Model = "Disk 1", SerialNumber = "S1", FileSystemSignatures = [], DeviceKey = Guid.NewGuid() };
        var hint = Guid.NewGuid();

        // An unknown disk has no key until one is offered; the hint given next becomes its key.
        Assert.Null(await Main.DeviceIdService.LookupKeyAsync(disk));
        Assert.Equal(hint, await Main.DeviceIdService.LookupKeyAsync(disk, hint));
        // A second, different hint is ignored because the disk already has a key.
        Assert.Equal(hint, await Main.DeviceIdService.LookupKeyAsync(disk, Guid.NewGuid()));

        var renamed = new GetInfo { Size = disk.Size, Model = "Disk 1 renamed", SerialNumber = "S1", FileSystemSignatures = [], DeviceKey = disk.DeviceKey };
        // The update matches the disk by size, serial number and DeviceKey, so the key stays with
        // it after the model changes.
        Assert.True(await Main.DeviceIdService.UpdateKeyAsync(renamed, hint));
        Assert.Equal(hint, await Main.DeviceIdService.LookupKeyAsync(renamed));
    }

    [Fact]
    public async Task Troubleshoot_url_takes_an_upload()
    {
        // Returns the upload URL, the submission id and the form fields the upload must carry
        // along with the file.
        var (url, id, fields) = await Main.TroubleshootService.GetSubmissionUrlAsync(null!, "job-test");

        using var form = new MultipartFormDataContent();
        foreach (var (name, value) in fields)
            form.Add(new StringContent(value), name);
        form.Add(new ByteArrayContent("log"u8.ToArray()), "file", "job.log");
        using var http = new HttpClient();
        Assert.Equal(HttpStatusCode.NoContent, (await http.PostAsync(url, form)).StatusCode);
        Assert.Equal("log", File.ReadAllText(Path.Join(client.Storage, id, "job.log")));
    }
}
