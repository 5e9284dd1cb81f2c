/*
 * Base class for collectors that package diagnostic data as a zip archive in a temporary file. The
 * constructor creates the file, which is deleted again when its stream closes. Collect writes a
 * metadata JSON entry, lets the subclass add its own entries through CollectWorkAsync and the Add
 * helpers, then rewinds the file and exposes it as DataStream. The temp stream belongs to this
 * object and is closed in DisposeManaged, so DataStream is usable only until disposal.
 */
using BelviRo.Disposable;
using Serilog;
using System.IO.Compression;
using System.Reflection;
using System.Text;
using System.Text.Json;
using CyriLio.Extensions;
using TeldeTo.Cloud.TroubleshootCommands.Services;
using static TeldeTo.Cloud.TroubleshootCommands.DataCollections.Plumbing.DataCollectionBase;

namespace TeldeTo.Cloud.TroubleshootCommands.DataCollections.Plumbing;

internal abstract class DataCollectionBase : IDisposableSafe
{
  private static readonly ILogger _logger = Log.ForContext<DataCollectionBase>();

  /// <summary>
  /// This object is later handed out as DataStream itself, not as a copy.
  /// </summary>
  private FileStream _tempFileStream;

  private DisposableSafe _disposableSafe;

  /// <summary>
  /// The file is named by a random GUID in N format (32 hex digits) under the Temp path. CreateNew
  /// throws if that file already exists, and FileShare.None keeps other handles out.
  /// </summary>
  public DataCollectionBase(Temp temp)
  {
    _disposableSafe = new(this, null);
    _tempFileStream = new(
      temp.GetTempPath(Guid.NewGuid().ToString("N")),
      FileMode.CreateNew,
      FileAccess.ReadWrite,
      FileShare.None,
      bufferSize: 1024 * 4,
      FileOptions.DeleteOnClose | FileOptions.Asynchronous);
    Temp = temp;
  }

  public abstract DataCollectionDescription CurrentDescription { get; }

  protected abstract Task CollectWorkAsync(ZipArchive zip, CancellationToken cancellationToken);

  /// <summary>
  /// Computes the install, log and state folders for the running OS on every property read; any OS
  /// other than Windows, Linux or macOS throws PlatformNotSupportedException.
  /// </summary>
  internal class DirectoriesInfo
  {
    public string ServicePath
    {
      get
      {
        if (OperatingSystem.IsWindows())
        {
          string? location = null;
          // A missing value, a non-string value or any registry read error all leave location
          // null, so the code falls back to the folder under Program Files.
          try
          {
            location = Microsoft.Win32.Registry.GetValue(
              @"HKEY_LOCAL_MACHINE\SOFTWARE\TeldeTo\Cloud\Service", "InstallLocation", null) as string;
          }
          catch { }
          if (location == null)
          {
            location = Path.Join(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "TeldeTo", "Cloud");
          }
          return location;
        }
        else if (OperatingSystem.IsLinux())
        {
          return @"/opt/teldeto/cloud";
        }
        else if (OperatingSystem.IsMacOS())
        {
          // This macOS path ends in a slash, while the Linux path above does not.
          return @"/opt/teldeto/cloud/";
        }
        else
        {
          throw new PlatformNotSupportedException("Unsupported OS for determining product path.");
        }
      }
    }

    /// <summary>
    /// Returns null on Linux and macOS, so callers must check for null before building a
    /// DirectoryInfo from it.
    /// </summary>
    public string? InstallerLogsPath
    {
      get
      {
        if (OperatingSystem.IsWindows())
        {
          return Path.Join(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TeldeTo.Cloud.Installer", "Logs");
        }
        else if (OperatingSystem.IsLinux())
        {
          // There isn't an installer on Linux.
          return null;
        }
        else if (OperatingSystem.IsMacOS())
        {
          // There isn't an installer on macOS.
          return null;
        }
        else
        {
          throw new PlatformNotSupportedException("Unsupported OS for determining product path.");
        }
      }
    }

    public string LogsPath
    {
      get
      {
        if (OperatingSystem.IsWindows())
        {
          return Path.Join(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TeldeTo.Cloud.Logs");
        }
        else if (OperatingSystem.IsLinux())
        {
          return @"/var/log/TeldeTo.Cloud.Logs";
        }
        else if (OperatingSystem.IsMacOS())
        {
          return @"/Library/Application Support/TeldeTo.Cloud.Logs";
        }
        else
        {
          throw new PlatformNotSupportedException("Unsupported OS for determining product path.");
        }
      }
    }

    public string ServiceStatePath
    {
      get
      {
        if (OperatingSystem.IsWindows())
        {
          return Path.Join(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TeldeTo.Cloud.Service");
        }
        else if (OperatingSystem.IsLinux())
        {
          return @"/var/lib/TeldeTo.Cloud.Service";
        }
        else if (OperatingSystem.IsMacOS())
        {
          return @"/Library/Application Support/TeldeTo.Cloud.Service";
        }
        else
        {
          throw new PlatformNotSupportedException("Unsupported OS for determining product path.");
        }
      }
    }
  }

  /// <summary>
  /// Builds a new DirectoriesInfo on each access; the class holds no state, so every instance
  /// returns the same paths.
  /// </summary>
  protected DirectoriesInfo Directories { get => new(); }

  /// <summary>
  /// Remains null until a call to Collect has finished.
  /// </summary>
  public Stream DataStream { get; private set; } = null!;

  protected Temp Temp { get; }

  public async Task Collect(CancellationToken cancellationToken = default)
  {
    // leaveOpen keeps the temp file open when the archive is disposed. Disposing the archive at
    // the end of this block writes the zip central directory, so the file is a complete zip only
    // after the block exits.
    using (ZipArchive zip = new(_tempFileStream, ZipArchiveMode.Create, leaveOpen: true))
    {
      // Falls back to the executing assembly when there is no entry assembly, so Name and Version
      // still come from a real assembly.
      AssemblyName currentAssembly = Assembly.GetEntryAssembly()?.GetName() ?? Assembly.GetExecutingAssembly().GetName();
      // The metadata entry is written before any subclass entry and holds the description fields
      // as indented JSON.
      await AddTextAsync(zip, "Troubleshoot.Commands.Metadata.json", JsonSerializer.Serialize(
        new
        {
          Name = currentAssembly.Name ?? "Unknown",
          Location = AppContext.BaseDirectory,
          Version = currentAssembly.Version?.ToString() ?? "Unknown",
          Framework = AppContext.TargetFrameworkName,
          Timestamp = DateTimeOffset.UtcNow,
          DataCollectionType = CurrentDescription.DataCollectionType.ToString(),
          DataCollectionName = CurrentDescription.Name,
          CurrentDescription.Description,
          CurrentDescription.CollectedItemDescriptions,
        },
        new JsonSerializerOptions()
        {
          WriteIndented = true
        }), cancellationToken: cancellationToken);
      await CollectWorkAsync(zip, cancellationToken);
    }
    if (DataStream != null)
    {
      await DataStream.DisposeAsync();
    }
    // Writing left the position at the end of the file; rewinding lets the consumer read the
    // archive from its start.
    _tempFileStream.Position = 0;
    DataStream = _tempFileStream;
  }

  /// <summary>
  /// Recursively mirrors a directory tree into the zip. The skip callback is asked once per file,
  /// and subdirectories are always entered. With no prefix, files go to the archive root; otherwise
  /// the prefix passes through EnsureSingleSlashAtEnd and each name is appended, so a
  /// subdirectory's prefix is its parent's prefix plus its own name.
  /// </summary>
  protected async Task AddDirectoryAsync(ZipArchive zip, DirectoryInfo directory, string? fullPath = null, Func<FileInfo, CancellationToken, Task<bool>>? skipAsyncFunc = null, CancellationToken cancellationToken = default)
  {
    if (!directory.Exists)
    {
      _logger.Warning("Directory '{DirectoryFullName}' does not exist. Skipping.", directory.FullName);
      return;
    }
    fullPath ??= "";
    if (fullPath != "")
    {
      fullPath = fullPath.EnsureSingleSlashAtEnd();
    }
    foreach (var file in directory.EnumerateFiles())
    {
      if (skipAsyncFunc != null && await skipAsyncFunc.Invoke(file, cancellationToken))
      {
        _logger.Verbose("Skipping file '{FileFullName}'.", file.FullName);
        continue;
      }
      await AddFileAsync(zip, file, fullPath + file.Name, cancellationToken);
    }
    foreach (DirectoryInfo subDirectory in directory.EnumerateDirectories())
    {
      await AddDirectoryAsync(zip, subDirectory, fullPath + subDirectory.Name, skipAsyncFunc, cancellationToken);
    }
  }

  protected async Task AddFileAsync(ZipArchive zip, FileInfo file, string? fullPath = null, CancellationToken cancellationToken = default)
  {
    if (!file.Exists)
    {
      return;
    }
    // The entry is created before the file is opened, so when opening or copying fails the archive
    // keeps this entry, empty or partial, next to the .error.txt entry.
    var entry = zip.CreateEntry(entryName: fullPath ?? file.Name, compressionLevel: CompressionLevel.Optimal);
    try
    {
      // FileShare.ReadWrite lets the file be read while another process still has it open for
      // writing.
      await using var sIn = file.Open(FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
      await using var sOut = await entry.OpenAsync(cancellationToken);
      await sIn.CopyToAsync(sOut, 1024 * 1024, cancellationToken);
    }
    catch (Exception error)
    {
      // The await using streams of the try block are disposed before this handler runs. That order
      // matters because a zip in Create mode allows only one open entry at a time.
      _logger.Warning(error, "Unable to add file '{FileFullName}'. Skipping.", file.FullName);
      await using var sErrorOut = await zip.CreateEntry(entryName: (fullPath ?? file.Name) + ".error.txt",
        compressionLevel: CompressionLevel.Optimal).OpenAsync(cancellationToken);
      await using var swErrorOut = new StreamWriter(sErrorOut, Encoding.UTF8);
      await swErrorOut.WriteAsync($"Error adding file '{file.FullName}': {error}".AsMemory(), cancellationToken);
    }
  }

  /// <summary>
  /// Rejects a null, empty or whitespace-only entry path and a null text. With Encoding.UTF8,
  /// StreamWriter writes a byte order mark at the start of the entry.
  /// </summary>
  protected async Task AddTextAsync(ZipArchive zip, string fullPath, string text, Encoding? encoding = null, CancellationToken cancellationToken = default)
  {
    if (string.IsNullOrWhiteSpace(fullPath))
    {
      throw new ArgumentException("Entry path must be provided.", nameof(fullPath));
    }
    if (text == null)
    {
      throw new ArgumentNullException(nameof(text));
    }
    await using var sOut = await zip.CreateEntry(fullPath, CompressionLevel.Optimal).OpenAsync(cancellationToken);
    // Declared after the entry stream, so it is disposed first and flushes its buffered text into
    // the entry before the entry closes.
    await using var writer = new StreamWriter(sOut, encoding ?? Encoding.UTF8);
    await writer.WriteAsync(text.AsMemory(), cancellationToken);
  }

  /// <summary>
  /// Closing the temp stream deletes the file through DeleteOnClose, which also ends any use of
  /// DataStream.
  /// </summary>
  public void DisposeManaged()
  {
    _tempFileStream.Dispose();
  }

  /// <summary>
  /// Left empty because every resource held here is a managed stream.
  /// </summary>
  public void DisposeNative()
  {
  }

  public void Dispose()
  {
    _disposableSafe.Dispose();
  }

  /// <summary>
  /// Collect copies every field into the metadata JSON and writes the type as its enum name.
  /// </summary>
  public record DataCollectionDescription(
    DataCollectionTypes DataCollectionType,
    string Name,
    string Description,
    string[] CollectedItemDescriptions);

  /// <summary>
  /// Factory.Create maps each value to one collector class.
  /// </summary>
  public enum DataCollectionTypes
  {
    AccountInfo,
    ApplicationState,
    ApplicationLogs,
    ServiceDump,
    SystemInfo
  }
}
