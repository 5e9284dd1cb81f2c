// The host's part of the client library, against the cloud stand-in (stubs/cloud-service) and the signal stand-in
// (stubs/signal-server, sharing the tokens through --signal-keys / --keys-file):
//   TELDETO_CLOUD_HOST=local SSL_CERT_FILE=/tmp/cloud-service-certs/trust.pem \
//       dotnet run --project examples/ClientLibrary -- <folder> [signal host:port]
// It keeps its store in <folder>/store (a JsonNodeStore) and the data-protection certificate in <folder>/keys,
// links the device, syncs a note of its own type to the cloud, reads back a change made in the cloud (the user's edit
// on the dashboard, which the stand-in offers as POST /Dashboard/Store/{key}), sets an app state, sends a metric and
// stops. Run it twice on one folder: the second run finds the link kept. The stand-in's account has no paid feature, so
// the library keeps app states and metrics off and both report false.
using System.Diagnostics;
using System.Net;
using BelviRo.OmniStore;
using BelviRo.OmniStore.NodeStores;
using TeldeTo.Cloud.ClientLibrary;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Service;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;
using ClientLibraryExample;

if (args.Length is < 1 or > 2)
{
    Console.Error.WriteLine("Usage: ClientLibrary.Example <folder> [signal host:port]");
    return 2;
}
static bool WaitFor(Func<bool> condition, int seconds = 30)
{
    var stopwatch = Stopwatch.StartNew();
    while (!condition() && stopwatch.Elapsed < TimeSpan.FromSeconds(seconds))
        Thread.Sleep(100);
    return condition();
}

var folder = Directory.CreateDirectory(args[0]);
// AutoConnectService watches this folder for a connection token.
Directory.CreateDirectory("/var/lib/TeldeTo.Cloud.Service");
var signal = (args.Length > 1 ? args[1] : "127.0.0.1:34160").Split(':');
CyleNor.Client.Settings.SignalServerHosts = [new DnsEndPoint(signal[0], int.Parse(signal[1]))];
Main.Setup.DataProtectionCertificateDirectory = folder.CreateSubdirectory("keys");
var store = Store.Create(true, false, new JsonNodeStore(folder.CreateSubdirectory("store")));
Main.Initialize(store);
var connect = store.GetFirstObject<ConnectInfo>();
Console.WriteLine($"1. Initialized on {folder.FullName}: linked already: {Main.IsLinked} ({connect.Connected?.UserName})");

Main.Start();
Console.WriteLine($"2. Started: store synchronization started: {Main.StoreSynchronizationService.IsStarted}");

if (!Main.IsLinked)
{
    connect.IsConnecting = true;
    var states = new List<ConnectInfo.ConnectingStates>();
    WaitFor(() =>
    {
        if (states.LastOrDefault() != connect.ConnectingState)
            states.Add(connect.ConnectingState);
        return connect.IsConnected;
    });
    Console.WriteLine($"3. Linked: {connect.IsConnected}, as {connect.Connected?.UserName} ({connect.Connected?.UserId}), states seen: {string.Join(", ", states)}");
    if (!connect.IsConnected)
    {
        Console.WriteLine("   The link failed: is the cloud stand-in (stubs/cloud-service) running? Stopping.");
        Main.Stop();
        return 1;
    }
}
else
    Console.WriteLine($"3. Link kept from the last run: {connect.Connected?.UserName} ({connect.Connected?.UserId})");
WaitFor(() => Main.StoreSynchronizationService.IsStarted && store.GetFirstObject<GlobalStateInfo>() != null);
var globalState = store.GetFirstObject<GlobalStateInfo>();
Console.WriteLine($"4. Synchronization started: {Main.StoreSynchronizationService.IsStarted}, account features from the cloud: Plus {globalState?.Features.Plus}, DiskScanner {globalState?.Features.DiskScanner}");
if (!Main.StoreSynchronizationService.IsStarted)
{
    Console.WriteLine("   The cloud cannot be reached: is the cloud stand-in (stubs/cloud-service) running? Stopping.");
    Main.Stop();
    return 1;
}
WaitFor(() => CyleNor.Client.Controller?.IsConnected == true, 10);
Console.WriteLine($"   Signal server {string.Join(':', signal)} connected: {CyleNor.Client.Controller?.IsConnected == true} (app states and metrics go by it when it is)");

var note = store.GetFirstObject<ExampleNote>();
if (note == null)
    store.AddPersistent(note = new ExampleNote());
var sent = Main.StoreSynchronizationService.SynchronizedToCloudCount;
note.Text = $"written by the example at {DateTime.Now:T}";
WaitFor(() => Main.StoreSynchronizationService.SynchronizedToCloudCount > sent);
Console.WriteLine($"5. Note '{note.Text}' synchronized to the cloud: {Main.StoreSynchronizationService.SynchronizedToCloudCount > sent}");

using (var dashboard = new HttpClient())
{
    var reply = dashboard.PostAsync($"https://local.service-host.example/Dashboard/Store/{note.GetCloudPersistentKey()}",
        new StringContent("{\"Text\":\"edited on the dashboard\"}")).Result;
    Console.WriteLine($"6. Dashboard edit in the cloud: {(int)reply.StatusCode} {reply.Content.ReadAsStringAsync().Result}");
}
Main.StoreSynchronizationService.ForceSynchronize(note);
Console.WriteLine($"7. Note read back after forced synchronization: '{store.GetFirstObject<ExampleNote>()?.Text}'");

var stateSet = Main.AppStatesService.SetState(AppStatesService.Categories.Activity, "ExampleNote",
    new AppStatesService.KeyedValue(new { Text = store.GetFirstObject<ExampleNote>()?.Text }, DateTime.Now.Ticks.ToString()), null);
// App states and metrics are for accounts with a paid feature; the stand-in's account has none (it answers unpaid).
Console.WriteLine($"8. App state Activity.ExampleNote set: {stateSet} (app states on: {Main.AppStatesService.IsConnected})");

var metricSent = Main.MetricsService.SendMetrics(store.GetFirstObject<InstallationIdInfo>().InstallationId, [new MetricsService.Metric(false, 1, 42)]);
Console.WriteLine($"9. Metric category 1 = 42 sent: {metricSent} (metrics on: {Main.MetricsService.IsConnected})");

Main.Stop();
Thread.Sleep(1000); // the store writes its files in the background
Console.WriteLine($"10. Stopped; the store folder holds {folder.GetDirectories("store")[0].GetFiles("*.json").Length} files");
return connect.IsConnected ? 0 : 1;

// The note is declared in a namespace: the JsonNodeStore names a node's file from its type's namespace.
namespace ClientLibraryExample
{
    /// <summary>
    /// The host's own storable: one note, kept in the store and synchronized both ways with the cloud.
    /// </summary>
    [Serializable]
    [CloudSynchronizationRule(SynchronizationType = SynchronizationTypes.Single, SynchronizationDirection = SynchronizationDirections.TwoWay,
        ConflictResolution = SynchronizationConflictResolutions.CloudWins)]
    public class ExampleNote : ICloudStorable
    {
        string? _text;
        public string? Text
        {
            get => _text;
            set
            {
                _text = value;
                // A new ChangeId marks the edit for synchronization (only a stored note has listeners).
                if (Changed != null)
                {
                    ChangeId = Guid.NewGuid();
                    Changed(this);
                }
            }
        }
        public Guid ChangeId { get; set; } = Guid.NewGuid();
        public string GetCloudPersistentKey() => "ExampleNote";
        public string GetParentLocalPersistentKeyFromCloudPersistentKey(string cloudPersistentKey) => cloudPersistentKey;
        public object Clone() => MemberwiseClone();
        [field: NonSerialized]
        public event IStorable.ChangedEventHandler? Changed;
    }
}
