// Stands in for the cloud API that the client library (005_TeldeToCloudClientLibrary) calls under /Api on the host
// its Service/Api/Naming.cs gives for TELDETO_CLOUD_HOST=local, with the methods, bodies and encodings of its
// Service/Api classes: JSON requests (Newtonsoft's names), JSON or BSON replies, multipart JSON + BSON file uploads.
// State is in memory, one account (the stand-in's user): linked installations and their tokens, a store of
// storables with revisions (what one client sets another gets), app states, metrics, device ids.
// Not served: License/Find (nothing calls it, and a licence server stand-in would only refuse), Status and Test
// (nothing calls them).
//
// The cloud's own knowledge comes from these options, not from the client:
//   --features Plus,DiskScanner      the account's paid features (Hello, GetGlobalState, the GlobalStateInfo in its
//                                    store); none by default: the account is unpaid, and only a test's own call sets them
//   --notifications Email,Sms        the notification channels enabled (Sms, Email, Twitter, Pushover)
//   --usb-methods 152d:0578=p,...    USB passthrough methods by vendor:product (others get t, the client's default)
//   --bitflock-rate 10/60            BitFlock answers at most this many requests per this many seconds, then
//                                    NotAvailable with RetryAfter the rest of the window
//   --token-lifetime 3600            seconds an access token lives
//   --valid-for 0                    seconds a stored item stays valid before the client checks it again (0: no limit)
//   --signal-keys <file>             where the tokens last issued are written for the signal stand-in (--keys-file),
//                                    as the cloud and the signal server share their tokens
// SMART meanings come from the small table below (the common ATA attributes, the same for every model).
using System.Collections.Concurrent;
using System.Security.Cryptography;
using System.Text;
using Microsoft.AspNetCore.WebUtilities;
using Microsoft.Net.Http.Headers;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Newtonsoft.Json.Linq;

static class ClientApi
{
    record Link(string RefreshToken, string DeviceName);
    record Item(string Type, string? ParentKey, string Key, ulong Revision, DateTime CreatedAtUtc, DateTime UpdatedAtUtc, byte[] Bson);
    record Device(Guid Id, DateTime CreatedAtUtc, JObject Info);

    static readonly (int Id, string Name, string Format, string Description)[] SmartTable =
    [
        (1, "Raw Read Error Rate", "raw48", "Rate of hardware read errors."),
        (5, "Reallocated Sectors Count", "raw48", "Sectors moved to the spare area after read, write or verify errors."),
        (9, "Power-On Hours", "raw24(raw8)", "Hours spent powered on."),
        (12, "Power Cycle Count", "raw48", "Full power on/off cycles."),
        (194, "Temperature", "tempminmax", "Current internal temperature in degrees Celsius."),
        (197, "Current Pending Sector Count", "raw48", "Unstable sectors waiting to be remapped."),
        (198, "Offline Uncorrectable", "raw48", "Sectors that could not be read or written in an offline scan."),
    ];

    public static void Map(WebApplication app, IConfiguration config, string userName, string userId,
        ConcurrentDictionary<string, DateTimeOffset> accessTokens, Func<HttpContext, bool> isAuthorized,
        Func<string?, string, string?, IResult> submission)
    {
        var log = app.Logger;
        var accountId = Guid.TryParse(userId, out var guid) ? guid : new Guid(MD5.HashData(Encoding.UTF8.GetBytes(userId)));
        string[] List(string key, string fallback) => (config[key] ?? fallback).Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
        var features = List("features", "");
        var notifications = List("notifications", "Email");
        var usbMethods = List("usb-methods", "152d:0578=p,0bda:9210=m").Select(m => m.Split('=')).ToDictionary(m => m[0].ToLowerInvariant(), m => m[1]);
        var rate = (config["bitflock-rate"] ?? "10/60").Split('/').Select(int.Parse).ToArray();
        var tokenLifetime = TimeSpan.FromSeconds(int.Parse(config["token-lifetime"] ?? "3600"));
        var validFor = int.Parse(config["valid-for"] ?? "0") is var v and > 0 ? TimeSpan.FromSeconds(v) : (TimeSpan?)null;

        var pendingLinks = new ConcurrentDictionary<Guid, bool>();
        var links = new ConcurrentDictionary<Guid, Link>();                  // installation -> link
        var tokenInstallations = new ConcurrentDictionary<string, Guid>();  // access token -> installation
        var store = new Dictionary<string, Item>();                         // type~parent~key -> item, under lock
        ulong revision = 0;
        var appStates = new ConcurrentDictionary<string, string>();
        var devices = new ConcurrentDictionary<Guid, Device>();
        var bitFlockWindow = (Start: DateTime.UtcNow, Count: 0);
        var bitFlockLock = new object();

        var featureInfo = new JObject { ["Plus"] = features.Contains("Plus"), ["DiskScanner"] = features.Contains("DiskScanner") };
        var globalState = new JObject
        {
            ["ChangeId"] = Guid.NewGuid(), ["SubVersion"] = 0, ["LocalVersion"] = 3, ["Features"] = featureInfo,
            ["Plus"] = new JObject { ["IsSubscribed"] = features.Contains("Plus"), ["TrialExpiresAtUtc"] = null, ["UnsubscribedAtUtc"] = null },
        };

        static byte[] ToBson(object value)
        {
            var stream = new MemoryStream();
            using (var writer = new BsonDataWriter(stream))
                JsonSerializer.CreateDefault().Serialize(writer, value);
            return stream.ToArray();
        }
        static JObject FromBson(byte[] bson)
        {
            using var reader = new BsonDataReader(new MemoryStream(bson));
            return JObject.Load(reader);
        }
        static IResult Json(object? value) => Results.Text(JsonConvert.SerializeObject(value), "application/json");
        static IResult Bson(object value) => Results.Bytes(ToBson(value), "application/bson");
        static async Task<JObject> Body(HttpRequest request)
        {
            var text = await new StreamReader(request.Body).ReadToEndAsync();
            return string.IsNullOrWhiteSpace(text) ? new JObject() : JObject.Parse(text);
        }
        // 005's multipart requests: JSON parts without a name, then named file parts.
        static async Task<(List<JObject> Json, Dictionary<string, byte[]> Files)> Multipart(HttpRequest request)
        {
            var boundary = HeaderUtilities.RemoveQuotes(MediaTypeHeaderValue.Parse(request.ContentType).Boundary).Value!;
            var reader = new MultipartReader(boundary, request.Body);
            var (json, files) = (new List<JObject>(), new Dictionary<string, byte[]>());
            while (await reader.ReadNextSectionAsync() is { } section)
            {
                var body = new MemoryStream();
                await section.Body.CopyToAsync(body);
                if (section.ContentType?.StartsWith("application/json") == true)
                    json.Add(JObject.Parse(Encoding.UTF8.GetString(body.ToArray())));
                else if (ContentDispositionHeaderValue.TryParse(section.ContentDisposition, out var disposition))
                    files[HeaderUtilities.RemoveQuotes(disposition.Name).Value!] = body.ToArray();
            }
            return (json, files);
        }
        Guid? Installation(HttpContext context) =>
            isAuthorized(context) && tokenInstallations.TryGetValue(context.Request.Headers.Authorization.ToString()[7..].Trim(), out var id) ? id : null;
        // Every token-bearing call: 401 without a live token, else the handler with the caller's installation.
        void Api(string method, string path, Func<HttpContext, Guid, Task<IResult>> handler) =>
            app.MapMethods("/Api" + path, [method], async (HttpContext context) =>
                Installation(context) is { } installation ? await handler(context, installation) : Results.Unauthorized());

        // ---- Security ----

        app.MapPost("/Api/v1/Security/LinkComputer", async (HttpRequest request) =>
        {
            var info = await Body(request);
            var installation = info.Value<string>("InstallationId") is { } text && Guid.TryParse(text, out var id) ? id : Guid.Empty;
            if (installation == Guid.Empty)
                return Results.BadRequest("InstallationId is required.");
            // A connection token stands for a sign-in made elsewhere and links at once; otherwise the first request
            // waits for the user (401), and the next one finds the device flow approved, as it is at once here.
            if (string.IsNullOrEmpty(info.Value<string>("ConnectionToken")) && pendingLinks.TryAdd(installation, true))
            {
                log.LogInformation("Link of {Installation} ({DeviceName}) waits for authorization", installation, info.Value<string>("DeviceName"));
                return Results.Unauthorized();
            }
            pendingLinks.TryRemove(installation, out _);
            var link = new Link(Convert.ToBase64String(RandomNumberGenerator.GetBytes(32)), info.Value<string>("DeviceName") ?? "");
            links[installation] = link;
            log.LogInformation("Linked {Installation} ({DeviceName}) to {UserName}{Site}", installation, link.DeviceName, userName,
                info.Value<string>("ConnectionToken") is { Length: > 0 } ? $" by connection token (site {info.Value<string>("SiteId")})" : "");
            return Json(new { RefreshToken = link.RefreshToken, UserName = userName, UserId = accountId });
        });

        app.MapPost("/Api/v1/Security/GetAccessToken", async (HttpRequest request) =>
        {
            var info = await Body(request);
            if (!Guid.TryParse(info.Value<string>("InstallationId"), out var installation)
                || !links.TryGetValue(installation, out var link) || link.RefreshToken != info.Value<string>("RefreshToken"))
                return Results.Unauthorized();
            var accessToken = Convert.ToHexString(RandomNumberGenerator.GetBytes(24)).ToLowerInvariant();
            accessTokens[accessToken] = DateTimeOffset.UtcNow + tokenLifetime;
            tokenInstallations[accessToken] = installation;
            log.LogInformation("Issued an API access token for {Installation}, expires after {Lifetime}", installation, tokenLifetime);
            if (config["signal-keys"] is { } signalKeys)
            {
                File.WriteAllText(signalKeys + ".new", $"{accessToken} {link.RefreshToken}");
                File.Move(signalKeys + ".new", signalKeys, true);
            }
            return Json(new { AccessToken = accessToken, NewRefreshToken = (string?)null, ExpiresAfter = tokenLifetime });
        });

        // ---- App ----

        Api("POST", "/v3/App/Hello", async (context, installation) =>
        {
            var info = await Body(context.Request);
            log.LogInformation("Hello from {Installation}: {AppName} {AppVersion} on {DeviceName}", installation,
                info.Value<string>("AppName"), info.Value<string>("AppVersion"), info.Value<string>("DeviceName"));
            return Json(new { Features = featureInfo, UserName = userName, UserId = accountId });
        });
        Api("POST", "/v3/App/Unlink", (context, installation) =>
        {
            links.TryRemove(installation, out _);
            foreach (var token in tokenInstallations.Where(t => t.Value == installation).Select(t => t.Key))
                accessTokens.TryRemove(token, out _);
            log.LogInformation("Unlinked {Installation}", installation);
            return Task.FromResult(Results.Ok());
        });
        Api("POST", "/v3/App/Error", async (context, installation) =>
        {
            var info = await Body(context.Request);
            log.LogWarning("Error reported by {Installation}: {ErrorType}: {ErrorMessage}", installation, info.Value<string>("ErrorType"), info.Value<string>("ErrorMessage"));
            return Results.Ok();
        });
        Api("GET", "/v3/App/GetGlobalState", (context, installation) => Task.FromResult(Json(globalState)));

        // ---- Store: one store per account; each save gives the item the account's next revision ----

        string Id(string? type, string? parentKey, string? key) => $"{type}~{parentKey}~{key}";
        object Typed(Item item, bool withStorable) => new
        {
            CloudRevision = item.Revision, GroupKey = (string?)null, item.Key, item.ParentKey, item.CreatedAtUtc, item.UpdatedAtUtc,
            StorableBson = withStorable ? item.Bson : null, item.Type, ValidFor = validFor,
        };
        IEnumerable<Item> Find(JObject info) => store.Values.Where(item =>
            (info.Value<bool>("TypeAny") || item.Type == info.Value<string>("Type"))
            && (info.Value<bool>("KeyAny") || item.Key == info.Value<string>("Key"))
            && (info.Value<bool>("ParentKeyAny") || item.ParentKey == info.Value<string>("ParentKey")));
        object GetAll(JObject info)
        {
            lock (store)
                return new { CloudStorables = Find(info).Select(item => Typed(item, true)).ToArray() };
        }
        object Set(JObject info, byte[]? bson)
        {
            if (bson is not { Length: > 0 })
                return new { Result = 3 /* NoStorable */ };
            var (type, parentKey, key) = (info.Value<string>("Type")!, info.Value<string>("ParentKey"), info.Value<string>("Key")!);
            var known = info.Value<ulong?>("CloudRevision");
            lock (store)
            {
                store.TryGetValue(Id(type, parentKey, key), out var item);
                // A two-way item is saved only over the revision the client last saw; one-way items always are.
                if (info.Value<string>("Direction") != "OneWayToCloud")
                {
                    if (item == null && known != null)
                        return new { Result = 2 /* NoLongerExists */ };
                    if (item != null && known != item.Revision)
                        return new { Result = 1 /* BetterAvailable */ };
                }
                var now = DateTime.UtcNow;
                item = new Item(type, parentKey, key, ++revision, item?.CreatedAtUtc ?? now, now, bson);
                store[Id(type, parentKey, key)] = item;
                log.LogInformation("Store: saved {Type} {Key} at revision {Revision}: {Storable}", type, key, item.Revision, FromBson(bson).ToString(Formatting.None));
                return new { Result = 0 /* Saved */, ValidFor = validFor, Type = type, CloudStorable = Typed(item, false) };
            }
        }
        object Delete(JObject info)
        {
            lock (store)
            {
                var id = Id(info.Value<string>("Type"), info.Value<string>("ParentKey"), info.Value<string>("Key"));
                if (!store.TryGetValue(id, out var item))
                    return new { Result = 0 /* NotFound */ };
                if (info.Value<string>("Direction") != "OneWayToCloud" && info.Value<ulong?>("CloudRevision") is { } known && known < item.Revision)
                    return new { Result = 1 /* NotDeletedNewerExists */ };
                store.Remove(id);
                log.LogInformation("Store: deleted {Type} {Key}", item.Type, item.Key);
                return new { Result = 3 /* Deleted */ };
            }
        }
        object DeleteAll(JObject info)
        {
            lock (store)
            {
                var found = Find(info).ToArray();
                foreach (var item in found)
                    store.Remove(Id(item.Type, item.ParentKey, item.Key));
                return new { DeletedCount = (long)found.Length };
            }
        }
        // The account's global state lives in its store too, as the client keeps it (a single GlobalStateInfo).
        const string GlobalStateType = "TeldeTo.Cloud.ClientLibrary.Comm.Info.GlobalStateInfo, TeldeTo.Cloud.ClientLibrary";
        Set(new JObject { ["Type"] = GlobalStateType, ["Key"] = "GlobalStateInfo", ["Direction"] = "OneWayToCloud" }, ToBson(globalState));

        // No load to spread here, so no wait.
        Api("POST", "/v5/Store/Throttle", (context, installation) => Task.FromResult(Bson(new { DelayS = 0.0 })));
        Api("POST", "/v5/Store/GetAll", async (context, installation) => Bson(GetAll(await Body(context.Request))));
        Api("POST", "/v5/Store/GetAllBatch", async (context, installation) =>
            Bson(new { BatchResults = (await Body(context.Request))["Batch"]!.Select(info => GetAll((JObject)info)).ToArray() }));
        Api("POST", "/v5/Store/Check", async (context, installation) =>
        {
            var info = await Body(context.Request);
            lock (store)
            {
                if (!store.TryGetValue(Id(info.Value<string>("Type"), info.Value<string>("ParentKey"), info.Value<string>("Key")), out var item))
                    return Bson(new { Result = 0 /* NotFound */ });
                var better = info.Value<ulong?>("CloudRevision") is not { } known || known < item.Revision;
                return Bson(new { Result = better ? 1 /* FoundBetter */ : 2 /* YouHaveTheBestCopy */, ValidFor = validFor, CloudStorable = Typed(item, better) });
            }
        });
        Api("POST", "/v5/Store/Set", async (context, installation) =>
        {
            var (json, files) = await Multipart(context.Request);
            return Bson(Set(json.Single(), files.GetValueOrDefault("storable")));
        });
        Api("POST", "/v5/Store/SetBatch", async (context, installation) =>
        {
            var (json, files) = await Multipart(context.Request);
            return Bson(new { BatchResults = json.Single()["Batch"]!.Select((info, i) => Set((JObject)info, files.GetValueOrDefault($"storable{i}"))).ToArray() });
        });
        Api("DELETE", "/v5/Store/Delete", async (context, installation) => Bson(Delete(await Body(context.Request))));
        Api("DELETE", "/v5/Store/DeleteAll", async (context, installation) => Bson(DeleteAll(await Body(context.Request))));
        Api("DELETE", "/v5/Store/DeleteAllBatch", async (context, installation) =>
            Bson(new { BatchResults = (await Body(context.Request))["Batch"]!.Select(info => DeleteAll((JObject)info)).ToArray() }));

        // The user's edit of a stored item on the web dashboard: the given properties replace the item's own.
        app.MapPost("/Dashboard/Store/{key}", async (string key, HttpRequest request) =>
        {
            var changes = await Body(request);
            lock (store)
            {
                if (store.Values.FirstOrDefault(i => i.Key == key) is not { } item)
                    return Results.NotFound();
                var storable = FromBson(item.Bson);
                storable.Merge(changes);
                store[Id(item.Type, item.ParentKey, key)] = item with { Revision = ++revision, UpdatedAtUtc = DateTime.UtcNow, Bson = ToBson(storable) };
                log.LogInformation("Store: dashboard edit of {Type} {Key} at revision {Revision}: {Storable}", item.Type, key, revision, storable.ToString(Formatting.None));
                return Json(new { CloudRevision = revision });
            }
        });

        // ---- App states, metrics, notifications ----

        Api("POST", "/v3/AppState/Set", async (context, installation) =>
        {
            var (json, files) = await Multipart(context.Request);
            var info = json.Single();
            var value = FromBson(files["value"]).ToString(Formatting.None);
            appStates[$"{info.Value<string>("Category")}~{info.Value<string>("Key")}"] = value;
            log.LogInformation("App state {Category}.{Key} of {Installation} set to {Value}", info.Value<string>("Category"), info.Value<string>("Key"), installation, value);
            return Results.Ok();
        });
        Api("POST", "/v3/AppState/Clear", async (context, installation) =>
        {
            var info = await Body(context.Request);
            appStates.TryRemove($"{info.Value<string>("Category")}~{info.Value<string>("Key")}", out _);
            log.LogInformation("App state {Category}.{Key} of {Installation} cleared", info.Value<string>("Category"), info.Value<string>("Key"), installation);
            return Results.Ok();
        });
        Api("POST", "/v3/AppState/ClearAll", (context, installation) =>
        {
            appStates.Clear();
            log.LogInformation("App states of {Installation} cleared", installation);
            return Task.FromResult(Results.Ok());
        });
        Api("POST", "/v3/Metrics/ReportBatch", async (context, installation) =>
        {
            var info = await Body(context.Request);
            foreach (var metric in info["Metrics"]!)
                log.LogInformation("Metric of {CloudObjectId} at {TimestampUtc:o}: category {Category} = {Value}", info.Value<string>("CloudObjectId"),
                    info.Value<DateTime>("TimestampUtc"), metric.Value<int>("Category"), metric["Value"]?.ToString(Formatting.None));
            return Results.Ok();
        });
        Api("GET", "/v3/Notifications/GetEnabled", (context, installation) => Task.FromResult(Json(new
        {
            SmsEnabled = notifications.Contains("Sms"), EmailEnabled = notifications.Contains("Email"),
            TwitterEnabled = notifications.Contains("Twitter"), PushoverEnabled = notifications.Contains("Pushover"),
        })));

        // ---- BitFlock (device knowledge), rate-limited ----

        TimeSpan? BitFlockBusy()
        {
            lock (bitFlockLock)
            {
                var now = DateTime.UtcNow;
                if (now - bitFlockWindow.Start >= TimeSpan.FromSeconds(rate[1]))
                    bitFlockWindow = (now, 0);
                if (++bitFlockWindow.Count <= rate[0])
                    return null;
                var retryAfter = bitFlockWindow.Start + TimeSpan.FromSeconds(rate[1]) - now;
                log.LogInformation("BitFlock: more than {Count} requests in {Seconds} s, NotAvailable for {RetryAfter}", rate[0], rate[1], retryAfter);
                return TimeSpan.FromSeconds(Math.Ceiling(retryAfter.TotalSeconds));
            }
        }
        Api("POST", "/v4/BitFlock/LookupUsbPassthroughMethod", async (context, installation) =>
        {
            var info = await Body(context.Request);
            if (BitFlockBusy() is { } retryAfter)
                return Json(new { Method = (string?)null, ReturnMessage = "NotAvailable", RetryAfter = retryAfter });
            var method = usbMethods.GetValueOrDefault($"{info.Value<string>("VendorId")}:{info.Value<string>("ProductId")}".ToLowerInvariant(), "t");
            log.LogInformation("BitFlock: USB {VendorId}:{ProductId} uses method {Method}", info.Value<string>("VendorId"), info.Value<string>("ProductId"), method);
            return Json(new { Method = method });
        });
        Api("POST", "/v4/BitFlock/GetSmartMeanings", async (context, installation) =>
        {
            var info = await Body(context.Request);
            if (BitFlockBusy() is { } retryAfter)
                return Json(new { ReturnMessage = "NotAvailable", RetryAfter = retryAfter });
            log.LogInformation("BitFlock: SMART meanings for {Model}", info.Value<string>("Model"));
            return Json(new
            {
                GroupName = "ATA", Meanings = SmartTable.ToDictionary(a => a.Id, a => new { AttributeId = a.Id, a.Name, a.Format, a.Description }),
            });
        });

        // ---- Device ids: a device is known by its size and model with its serial number, or else its signature ----

        bool Same(JObject a, JObject b) => a.Value<ulong>("Size") == b.Value<ulong>("Size") && a.Value<string>("Model") == b.Value<string>("Model")
            && (a.Value<string>("SerialNumber") is { Length: > 0 } serial ? serial == b.Value<string>("SerialNumber") : a.Value<string>("Signature") == b.Value<string>("Signature"));
        Api("POST", "/v4/DeviceIds/Get", async (context, installation) =>
        {
            var info = await Body(context.Request);
            var device = devices.Values.FirstOrDefault(d => Same(d.Info, info));
            // An unknown device is registered under the id the client proposes, if it proposes one.
            if (device == null && Guid.TryParse(info.Value<string>("HintId"), out var hint))
                device = devices.GetOrAdd(hint, id => new Device(id, DateTime.UtcNow, info));
            log.LogInformation("Device id of {Model} {SerialNumber}: {Id}", info.Value<string>("Model"), info.Value<string>("SerialNumber"), device?.Id);
            return device == null ? Results.NotFound() : Json(new { device.Id, device.CreatedAtUtc });
        });
        Api("POST", "/v4/DeviceIds/Update", async (context, installation) =>
        {
            var info = await Body(context.Request);
            if (!Guid.TryParse(info.Value<string>("Id"), out var id) || !devices.TryGetValue(id, out var device))
                return Results.NotFound();
            devices[id] = device with { Info = info };
            log.LogInformation("Device id {Id} now {Model} {SerialNumber}", id, info.Value<string>("Model"), info.Value<string>("SerialNumber"));
            return Json(new { Updated = true });
        });

        // ---- Troubleshoot ----

        Api("POST", "/v4/Troubleshoot/GetSubmissionUrl", async (context, installation) =>
        {
            var info = await Body(context.Request);
            if (string.IsNullOrEmpty(info.Value<string>("Name")))
                return Results.BadRequest("Name is required.");
            return submission(info.Value<string>("Id"), info.Value<string>("Name")!, links.TryGetValue(installation, out var link) ? link.DeviceName : null);
        });
    }
}
