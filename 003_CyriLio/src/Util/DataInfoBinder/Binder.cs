/*
 * Holds the binding configuration and creates target objects for source objects, then hands each
 * source/target pair to ObjectBinder.TryBind. To create a target it first tries the function
 * registered by MapType for the source's exact runtime type, then the default function passed to
 * the constructor. ObjectBinder reads IgnoreTypes, Converters, BindAllProperties and
 * BindExistingOnly while synchronizing, and calls DespawnFunction when it releases a target.
 */
using BelviRo.Disposable;

namespace CyriLio.Util.DataInfoBinder;

public class Binder : IDisposableSafe
{
    private DisposableSafe _disposableSafe;

    internal HashSet<Type> IgnoreTypes { get; } = new HashSet<Type>();

    internal Dictionary<Type, Converters.IConverter> Converters { get; } = new Dictionary<Type, Converters.IConverter>();

    internal HashSet<Type> BindAllProperties = new HashSet<Type>();

    private Dictionary<Type, Func<SpawnContext, object?>> _spawnFunctions = new Dictionary<Type, Func<SpawnContext, object?>>();
    private Func<SpawnContext, object?>? _defaultSpawnFunction;

    internal Action<object>? DespawnFunction { get; }

    /// <summary>
    /// When true, ObjectBinder skips a source property whose name has no entry on the target,
    /// unless the property's declaring type was registered through BindAllPropertiesOn.
    /// </summary>
    public bool BindExistingOnly { get; set; }

    public class SpawnContext
    {
        public object Source { get; set; }
        public Type SpawnForSourceType { get; set; }

        public object? SourceParent { get; set; }
        public object? TargetParent { get; set; }

        public ObjectBinder? ParentBinder { get; set; }

        /// <summary>
        /// For a top-level bind with no parent binder, SourceParent, TargetParent and ParentBinder
        /// stay null.
        /// </summary>
        internal SpawnContext(object source, ObjectBinder? parentObjectBinder)
        {
            Source = source;
            SpawnForSourceType = source.GetType();
            SourceParent = parentObjectBinder?.Source;
            TargetParent = parentObjectBinder?.Target;
            ParentBinder = parentObjectBinder;
        }
    }

    public Binder(Func<SpawnContext, object?>? spawnFunction = null, Action<object>? despawnFunction = null)
    {
        _disposableSafe = new DisposableSafe( this );
        _defaultSpawnFunction = spawnFunction;
        DespawnFunction = despawnFunction;
    }

    public void AddConverter<T, TReturn>(Converters.IConverter<T, TReturn> converter)
    {
        // Converters are keyed by T, and Dictionary.Add throws if a converter for the same T is
        // already registered. ObjectBinder looks them up by a property's declared type, or by the
        // element type of an IEnumerable<T> property.
        Converters.Add(typeof(T), converter);
    }

    public void BindAllPropertiesOn<T>()
    {
        if (!BindAllProperties.Contains(typeof(T)))
        {
            BindAllProperties.Add(typeof(T));
        }
    }

    public void MapType<T>(Func<SpawnContext, object?> targetSpawner)
    {
        // A second mapping for the same T throws, as Dictionary.Add rejects duplicate keys.
        _spawnFunctions.Add(typeof(T), targetSpawner);
    }

    /// <summary>
    /// Only per-type mappings are checked, so this returns false for a type that TryBind could
    /// still bind through the default spawn function.
    /// </summary>
    public bool CanBind(Type type)
    {
        return _spawnFunctions.TryGetValue(type, out _);
    }

    /// <summary>
    /// If ObjectBinder.TryBind rejects a spawned target, nothing owns it, so it is despawned and
    /// disposed here. On success the returned binder owns the target and releases it in its
    /// DisposeManaged.
    /// </summary>
    public bool TryBind(object source, ObjectBinder? parentObjectBinder, out ObjectBinder? objectBinder)
    {
        if (TrySpawnTarget(new SpawnContext(source, parentObjectBinder), out object? target)
            && target is not null)
        {
            if (ObjectBinder.TryBind(this, source, target, parentObjectBinder, out objectBinder))
            {
                return true;
            }
            else
            {
                DespawnFunction?.Invoke(target);
                (target as IDisposable)?.Dispose();
            }
        }
        objectBinder = null;
        return false;
    }

    private bool TrySpawnTarget(SpawnContext spawnContext, out object? target)
    {
        // The lookup uses the exact runtime type, so a mapping for a base type or an interface
        // does not match a derived source. If a mapped spawner returns null, the default function
        // is tried next.
        if (_spawnFunctions.TryGetValue(spawnContext.SpawnForSourceType, out Func<SpawnContext, object?>? spawn))
        {
            target = spawn(spawnContext);
            if (target != null)
            {
                return true;
            }
        }
        if (_defaultSpawnFunction != null)
        {
            target = _defaultSpawnFunction(spawnContext);
            if (target != null)
            {
                return true;
            }
        }
        target = null;
        return false;
    }

    #region Implement IDisposable
    public void Dispose()
    {
        _disposableSafe.Dispose();
    }
    public void DisposeManaged()
    {
    }

    public void DisposeNative()
    {
    }
    #endregion
}
