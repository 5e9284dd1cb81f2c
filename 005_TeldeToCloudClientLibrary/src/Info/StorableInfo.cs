/*
 * Base for store records. It provides a lock for writers, shallow cloning and the IStorable
 * Changed event that subclasses raise through OnChanged.
 */
namespace TeldeTo.Cloud.ClientLibrary.Info
{
  using BelviRo.OmniStore;
  using System;

  public abstract class StorableInfo : IStorable, ICloneable
  {
    private Object _writeLock = new Object();

    protected Object WriteLock
    {
      get
      {
        // If the field is ever null, a new lock object is created here.
        return _writeLock ?? (_writeLock = new Object());
      }
    }



    protected StorableInfo()
    {

    }

    // Comes from ICloneable
    public Object Clone()
    {
      lock (WriteLock)
      {
        // MemberwiseClone copies the _writeLock reference, so a clone shares its lock object with
        // the source. Reference-typed fields are shared rather than copied.
        return this.MemberwiseClone();
      }
    }

    // Comes from IStorable
    public event IStorable.ChangedEventHandler Changed;

    protected virtual void OnChanged()
    {
      Changed?.Invoke(this);
    }
  }
}
