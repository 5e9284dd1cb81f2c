/*
 * Keeps ASP.NET Core Data Protection key XML in an OmniStore Store as DataProtectionKeyInfo
 * objects, and adds ProtectData and UnprotectData extensions for byte arrays. Each of those calls
 * builds a new service collection that uses the store repository, a fixed application name and a
 * 180-day key lifetime. It then picks how keys are protected at rest from
 * Settings.DataProtection_Encryption: DPAPI on Windows, a self-signed certificate kept on disk, or
 * no protection. Finally it creates a protector for the given purpose. UnprotectData falls back to
 * a legacy path when the current one throws. Repository reads and writes run inside the store's
 * lock context.
 */
using BelviRo.OmniStore;
using BelviRo.OmniStore.NodeStores;
using Microsoft.AspNetCore.DataProtection;
using Microsoft.AspNetCore.DataProtection.KeyManagement;
using Microsoft.AspNetCore.DataProtection.Repositories;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Options;
using Serilog;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Xml.Linq;

namespace TeldeTo.Cloud.ClientLibrary.Extensions;

public static class DataProtectionExtensions
{
    /// <summary>
    /// Registers a singleton options configurer that sets KeyManagementOptions.XmlRepository, so a
    /// StoreXmlRepository over the given store is created when the key management options are
    /// configured.
    /// </summary>
    public static IDataProtectionBuilder PersistKeysToStore(this IDataProtectionBuilder builder,
                                                            Store store)
    {
        if (builder is null)
        {
            throw new ArgumentNullException(nameof(builder));
        }

        if (store is null)
        {
            throw new ArgumentNullException(nameof(store));
        }

        builder.Services.AddSingleton<IConfigureOptions<KeyManagementOptions>>(services =>
        {
            return new ConfigureOptions<KeyManagementOptions>(options =>
            {
                options.XmlRepository = new StoreXmlRepository(store);
            });
        });

        return builder;
    }

    /// <summary>
    /// The data protection key manager calls GetAllElements to load existing keys and StoreElement
    /// to save newly created ones.
    /// </summary>
    private class StoreXmlRepository(Store store) : IXmlRepository
    {
        private readonly Store Store = store;

        public IReadOnlyCollection<XElement> GetAllElements()
        {
            List<XElement> elements = [];

            // Reading entries and removing bad ones both happen under the store lock, so the list
            // that is returned matches what stays in the store.
            using (Store.UsingLockContext())
            {
                foreach (var kv in Store.GetObjects<DataProtectionKeyInfo>())
                {
                    // An empty or whitespace value cannot hold key XML, so the entry is removed
                    // from the store instead of being returned.
                    if (string.IsNullOrWhiteSpace(kv.Value))
                    {
                        Logger.Warning("Data protection value is empty. Removing. (Name={name})",
                                        kv.Name);

                        Store.Remove(kv);

                        continue;
                    }

                    XElement xe;
                    try
                    {
                        // An entry whose text is not valid XML is logged, removed and skipped, so
                        // one bad entry does not stop the other keys from loading.
                        xe = XElement.Parse(kv.Value);
                    }
                    catch (Exception ex)
                    {
                        Logger.Warning(ex, "Error parsing data protection value. Removing. (Name={name})",
                                        kv.Name);

                        Store.Remove(kv);

                        continue;
                    }

                    elements.Add(xe);
                }
            }

            return elements.AsReadOnly();
        }

        /// <summary>
        /// Works as an upsert keyed by friendlyName: a matching entry has its Value replaced, and
        /// otherwise a new persistent entry is added.
        /// </summary>
        public void StoreElement(XElement element, string friendlyName)
        {
            var info = new DataProtectionKeyInfo()
            {
                Name = friendlyName,
                Value = element.ToString(),
            };
            using (Store.UsingLockContext())
            {
                var existingInfos = Store.GetObjects<DataProtectionKeyInfo>()
                                        .Where(i => i.Name == friendlyName)
                                        .ToList();
                if (existingInfos.Count > 1)
                {
                    // Normally this shouldn't happen, as the name should be unique for each key.
                    // Still, clean it up just in case there's a bug somewhere.
                    foreach (var extraInfo in existingInfos.Skip(1))
                    {
                        Logger.Warning("Multiple data protection keys with the same name. Removing. (Name={name})",
                                        extraInfo.Name);

                        Store.Remove(extraInfo);
                    }

                    // After duplicates are removed, only the first match is kept and updated
                    // below.
                    existingInfos = [.. existingInfos.Take(1)];
                }

                var existingInfo = existingInfos.FirstOrDefault();
                if (existingInfo is not null)
                {
                    // The matching entry is changed in place, and the method returns without
                    // adding a second entry under the same name.
                    existingInfo.Value = element.ToString();

                    return;
                }

                Store.AddPersistent(info);
            }
        }
    }

    /// <summary>
    /// Used as the data protection application name, as the password of the PFX file, and as the
    /// name given to the legacy provider, so changing it affects all three.
    /// </summary>
    private const string ApplicationName = "cloud.teldeto.Service-91549668-E0B2-482C-8974-9DC29C621CFC";

    private static readonly ILogger Logger = Log.ForContext(typeof(DataProtectionExtensions));

    /// <summary>
    /// Returns null when no certificate directory is configured. Otherwise it loads
    /// data-protection.pfx from that directory, or creates the file the first time. A new
    /// certificate uses a 4096-bit RSA key, marks key encipherment as its only usage, and is valid
    /// from now for 1000 years.
    /// </summary>
    private static X509Certificate2? GetOrCreateCertificate()
    {
        var directory = Main.Setup.DataProtectionCertificateDirectory;
        if (directory is null)
        {
            return null;
        }

        var filePath = Path.Join(directory.FullName, "data-protection.pfx");
        if (File.Exists(filePath))
        {
            var existingCert = X509CertificateLoader.LoadPkcs12(File.ReadAllBytes(filePath), ApplicationName);

            return existingCert;
        }

        using var rsa = RSA.Create(4096);
        var request = new CertificateRequest("CN=Evtanix Inc.", rsa,
                                              HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        request.CertificateExtensions.Add(
            new X509KeyUsageExtension(X509KeyUsageFlags.KeyEncipherment, critical: true)
        );
        var cert = request.CreateSelfSigned(DateTimeOffset.Now, DateTimeOffset.Now.AddYears(1000));

        var exportedBytes = cert.Export(X509ContentType.Pfx, ApplicationName);
        File.WriteAllBytes(filePath, exportedBytes);
        // On Unix-like systems the PFX file is limited to read and write by its owner.
        if (!OperatingSystem.IsWindows())
        {
            // Unix permissions
            File.SetUnixFileMode(filePath, UnixFileMode.UserRead | UnixFileMode.UserWrite);
        }

        // The returned certificate is loaded from the exported PFX bytes, the same way an existing
        // file is loaded.
        return X509CertificateLoader.LoadPkcs12(exportedBytes, ApplicationName);
    }

    /// <summary>
    /// Builds a new service collection and service provider on every call. Each case that succeeds
    /// jumps to the None case, which is the shared tail that builds the provider and returns the
    /// protector.
    /// </summary>
    private static IDataProtector CreateProtector(string purpose)
    {
        var services = new ServiceCollection();
        var builder = services.AddDataProtection()
            .PersistKeysToStore(Main.Store)
            .SetApplicationName(ApplicationName)
            .SetDefaultKeyLifetime(TimeSpan.FromDays(180));

        switch (Settings.DataProtection_Encryption)
        {
            // Auto uses DPAPI on Windows and a certificate elsewhere. If no certificate directory
            // is set, it logs a warning and leaves keys unprotected at rest instead of failing.
            case Settings.DataProtectionEncryptionTypes.Auto:
                if (OperatingSystem.IsWindows())
                {
                    builder = builder.ProtectKeysWithDpapi();
                    goto case Settings.DataProtectionEncryptionTypes.None;
                }

                var certificate = GetOrCreateCertificate();
                if (certificate is not null)
                {
                    builder = builder.ProtectKeysWithCertificate(certificate);
                    goto case Settings.DataProtectionEncryptionTypes.None;
                }

                Logger.Warning("Data protection encryption type is set to 'Auto'. No certificate is available. Using no encryption.");

                goto case Settings.DataProtectionEncryptionTypes.None;

            // Unlike Auto, Certificate throws when GetOrCreateCertificate returns null rather than
            // continuing without protection.
            case Settings.DataProtectionEncryptionTypes.Certificate:

                var cert = GetOrCreateCertificate();
                if (cert is not null)
                {
                    builder = builder.ProtectKeysWithCertificate(cert);
                    goto case Settings.DataProtectionEncryptionTypes.None;
                }

                throw new InvalidOperationException("Data protection encryption type is set to 'Certificate', but no certificate is available.");
            // Any enum value not listed here throws instead of defaulting to a protection mode.
            default:
                throw new InvalidOperationException("Unknown data protection encryption type.");
            // When reached directly, no at-rest protection has been added to the builder; when
            // reached by goto, DPAPI or a certificate has already been set.
            case Settings.DataProtectionEncryptionTypes.None:
                var provider = builder.Services.BuildServiceProvider().GetService<IDataProtectionProvider>()!;
                return provider.CreateProtector(purpose);
        }
    }

    /// <summary>
    /// The purpose string separates protectors, so data protected with one purpose must be
    /// unprotected with the same purpose.
    /// </summary>
    public static byte[] ProtectData(this byte[] data, string purpose = "Generic")
    {
        var protector = CreateProtector(purpose);

        return protector.Protect(data);
    }
    /// <summary>
    /// If the current protector throws, the legacy path is tried. A legacy success is logged and
    /// returned, while a legacy failure is ignored so that the original exception surfaces.
    /// </summary>
    public static byte[] UnprotectData(this byte[] data, string purpose = "Generic")
    {
        try
        {
            var protector = CreateProtector(purpose);

            return protector.Unprotect(data);
        }
        catch (Exception ex)
        {
            try
            {
                var legacyBytes = UnprotectDataLegacy(data, purpose);
                Logger.Information(ex, "Unprotected data using legacy method. (Purpose={purpose})",
                                        purpose);

                return legacyBytes;
            }
            catch
            { }

            // A bare throw rethrows the exception from the current path with its original stack
            // trace, not the one from the legacy attempt.
            throw;
        }
    }
    /// <summary>
    /// On non-Windows systems it calls Decrypt on the data. On Windows it uses a provider made by
    /// DataProtectionProvider.Create with the same application name, which does not use the store
    /// repository.
    /// </summary>
    private static byte[] UnprotectDataLegacy(this byte[] data, string purpose = "Generic")
    {
        // This method exists for migrating purposes.
        var appName = ApplicationName;

        if (!OperatingSystem.IsWindows())
        {
            return data.Decrypt();
        }

        var provider = DataProtectionProvider.Create(appName);
        var protector = provider.CreateProtector(purpose);
        return protector.Unprotect(data);
    }
}
