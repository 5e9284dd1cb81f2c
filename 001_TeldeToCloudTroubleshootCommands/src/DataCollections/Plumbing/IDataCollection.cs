using System;
using System.IO.Compression;
using System.Threading;
using System.Threading.Tasks;

namespace TeldeTo.Cloud.TroubleshootCommands.DataCollections.Plumbing;

/// <summary>
/// Interface for data collections that can be submitted.
/// </summary>
internal interface IDataCollection : IDisposable
{
    /// <summary>
    /// Static abstract, so each implementing type describes itself without an instance.
    /// </summary>
    static abstract DataCollectionBase.DataCollectionDescription Description { get; }

    /// <summary>
    /// Gets a description for the "current" version of the data collection.
    /// </summary>
    DataCollectionBase.DataCollectionDescription CurrentDescription { get; }

    /// <summary>
    /// Implementations write their data into the zip they are given and do not own or dispose it.
    /// </summary>
    Task CollectWorkAsync(
        ZipArchive zip,
        CancellationToken cancellationToken);
}
