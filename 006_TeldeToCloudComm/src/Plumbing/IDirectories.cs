/*
 * Exposes the program data path as a string and a metadata directory.
 */
#nullable enable

namespace TeldeTo.Cloud.Comm.Plumbing;

public interface IDirectories
{
    string            ProgramDataDirectoryFullName { get; }
    DirectoryInfo     MetadataDirectory { get; }
}
