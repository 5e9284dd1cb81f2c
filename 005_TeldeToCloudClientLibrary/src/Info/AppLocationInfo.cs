/*
 * Stores an application path as a storable record that raises Changed whenever the value really
 * changes.
 */
namespace TeldeTo.Cloud.ClientLibrary.Info
{
  using BelviRo.OmniStore;
  using System;
  using System.Diagnostics;

  
  [DebuggerDisplay($"{{{nameof(Path)}}}")]
  public class AppLocationInfo : StorableInfo
  {
    private String _path = null;

    public AppLocationInfo()
    {
    }

    public String Path
    {
      get
      {
        return _path;
      }

      set
      {
        // Assigning the same string again returns early, so no write and no Changed event occur.
        if (_path == value)
        {
          return;
        }

        lock (WriteLock)
        {
          _path = value;
        }

        // Changed is raised after the lock is released, so handlers do not run while WriteLock is
        // held.
        OnChanged();
      }
    }
  }
}
