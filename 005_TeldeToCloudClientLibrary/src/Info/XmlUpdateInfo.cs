/*
 * Parses an update-description XML document into version, download URL, signature, change notes
 * and the URL for the updater's own update information. Missing required parts throw.
 */
namespace TeldeTo.Cloud.ClientLibrary.Info
{
  using System;
  using System.Xml.Linq;

  internal class XmlUpdateInfo
  {
    public Version Version { get; set; }
    public string DownloadUrl { get; set; }
    public string SignatureRsa2 { get; set; }
    public string Changes { get; set; }
    public string UpdaterUpdateInfoUrl { get; set; }

    public static XmlUpdateInfo Parse(string xml)
    {
      var updateInfo = new XmlUpdateInfo();

      var doc = XDocument.Parse(xml);
      // The root must be named exactly UpdateInfo in no XML namespace. Malformed XML already
      // throws XmlException from XDocument.Parse.
      if (doc.Root?.Name != "UpdateInfo")
      {
        throw new Exception("Unable to get update information (root is not UpdateInfo).");
      }

      var version = doc.Root.Element("Version")?.Value;
      // A missing Version element gives null, which TryParse rejects. Version needs at least two
      // parts, so "2.1" parses but "2" does not.
      if (!Version.TryParse(version, out Version versionNumber))
      {
        throw new Exception("Unable to get update information (cannot parse Version).");
      }
      updateInfo.Version = versionNumber;

      var signature = doc.Root.Element("SignatureRsa2")?.Value;
      if (string.IsNullOrEmpty(signature))
      {
        throw new Exception("Unable to get update information (signature not found).");
      }
      updateInfo.SignatureRsa2 = signature;

      var downloadUrl = doc.Root.Element("DownloadUrl")?.Value;
      if (string.IsNullOrEmpty(downloadUrl))
      {
        throw new Exception("Unable to get update information (download URL not found).");
      }
      updateInfo.DownloadUrl = downloadUrl;

      // Changes and UpdaterUpdateInfoUrl are optional and stay null when their elements are
      // absent.
      updateInfo.Changes = doc.Root.Element("Changes")?.Value;

      updateInfo.UpdaterUpdateInfoUrl = doc.Root.Element("UpdaterUpdateInfoUrl")?.Value;

      return updateInfo;
    }
  }
}
