// Protects and unprotects a text with the client library's data protection:
//   dotnet run --project examples/ClientLibrary -- <key folder> [text]
// Main.Initialize takes the client's store (here an in-memory one) and builds the services without starting
// them, so no server is needed. The key ring is kept in that store; off Windows its key is encrypted with a
// certificate the library makes in the key folder (data-protection.pfx) on first use and reads back later.
// TELDETO_CLOUD_DATA_PROTECTION_ENCRYPTION=None|Certificate chooses another way (default Auto).
using System.Security.Cryptography;
using System.Text;
using BelviRo.OmniStore;
using TeldeTo.Cloud.ClientLibrary;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using TeldeTo.Cloud.ClientLibrary.Extensions;

if (args.Length is < 1 or > 2)
{
    Console.Error.WriteLine("Usage: ClientLibrary.Example <key folder> [text]");
    return 2;
}

var keys = Directory.CreateDirectory(args[0]);
var text = args.Length > 1 ? args[1] : "refresh-token";
var store = Store.Create(true, false);
Main.Setup.DataProtectionCertificateDirectory = keys;
Main.Initialize(store);
var certificate = new FileInfo(Path.Join(keys.FullName, "data-protection.pfx"));
Console.WriteLine($"Key folder {keys.FullName}, certificate {(certificate.Exists ? "found" : "not there yet")}, encryption {Environment.GetEnvironmentVariable("TELDETO_CLOUD_DATA_PROTECTION_ENCRYPTION") ?? "Auto"}");

var protectedBytes = Encoding.UTF8.GetBytes(text).ProtectData("Tokens");
Console.WriteLine($"Protected '{text}' for purpose Tokens: {protectedBytes.Length} bytes");
Console.WriteLine($"  {Convert.ToBase64String(protectedBytes)}");
certificate.Refresh();
Console.WriteLine($"Certificate {(certificate.Exists ? $"{certificate.Name} ({certificate.Length} bytes)" : "not used")}, key ring entries in the store: {store.GetObjects<DataProtectionKeyInfo>().Count()}");

var back = Encoding.UTF8.GetString(protectedBytes.UnprotectData("Tokens"));
Console.WriteLine($"Unprotected for purpose Tokens: '{back}'");

try
{
    protectedBytes.UnprotectData("Other");
    Console.WriteLine("FAILED: purpose Other read the data too.");
    return 1;
}
catch (CryptographicException e)
{
    Console.WriteLine($"Purpose Other is refused: {e.Message}");
}
return back == text ? 0 : 1;
