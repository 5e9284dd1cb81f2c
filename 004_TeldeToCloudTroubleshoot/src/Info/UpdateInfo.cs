/*
 * Turns an update-description XML document into a version, a download URL and a signature. It
 * throws as soon as the root name is wrong or any of the three elements is missing, empty or
 * unparsable. Instances come only from Parse, because the constructor is private.
 */
using System.Xml.Linq;

namespace TeldeTo.Cloud.Troubleshoot.Info;

internal class UpdateInfo
{
    public Version? Version { get; set; }

    public string? DownloadUrl { get; set; }

    public string? SignatureRsa2 { get; set; }

    UpdateInfo()
    {
    }

    public static UpdateInfo Parse(string xml)
    {
        var updateInfo = new UpdateInfo();
        var document = XDocument.Parse(xml);

        if (document.Root?.Name != "UpdateInfo")
        {
            throw new Exception("Unable to get update information (root is not UpdateInfo).");
        }

        // A missing Version element gives null, which TryParse rejects, so absence and malformed
        // text produce the same error.
        if (!Version.TryParse(document.Root.Element("Version")?.Value, out var version))
        {
            throw new Exception("Unable to get update information (cannot parse Version).");
        }

        updateInfo.Version = version;

        if (document.Root.Element("SignatureRsa2")?.Value is not { } signature || string.IsNullOrEmpty(signature))
        {
            throw new Exception("Unable to get update information (signature not found).");
        }

        updateInfo.SignatureRsa2 = signature;

        if (document.Root.Element("DownloadUrl")?.Value is not { } downloadUrl || string.IsNullOrEmpty(downloadUrl))
        {
            throw new Exception("Unable to get update information (download URL not found).");
        }

        updateInfo.DownloadUrl = downloadUrl;

        return updateInfo;
    }
}
