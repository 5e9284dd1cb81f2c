/*
 * Exposes the program-data directory as a full-path string and the metadata directory as a
 * DirectoryInfo.
 */
namespace TeldeTo.Cloud.Comm.Interfaces
{
    public interface IDirectories
    {
        string ProgramDataDirectoryFullName { get; }
        DirectoryInfo MetadataDirectory { get; }
    }
}
