/*
 * Keeps a target object in step with the public, non-indexed instance properties declared directly
 * on a source object, and creates child binders through Binder for nested objects and collection
 * items. The constructor synchronizes every property at once. After that, a PropertyChanged event
 * from the source queues its property for a delayed selective sync, while changes in nested
 * observables or collections queue a delayed full sync. For each property, SynchronizeProperty
 * tries item binders for enumerables, then a child binder, then a plain or converted copy, all
 * under Lock. Disposal tears down children and then despawns and disposes the target.
 */
using BelviRo.Actions;
using BelviRo.Disposable;
using BelviRo.WeakEvents;
using Serilog;
using System.Collections;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Reflection;

namespace CyriLio.Util.DataInfoBinder;

public abstract class ObjectBinder : IDisposableSafe
{
    private DisposableSafe _disposableSafe;
    /// <summary>
    /// Change handlers call these through CallDelayed instead of synchronizing inside the event.
    /// </summary>
    private readonly RepeatableAction _synchronizeSelectedPropertiesSoon;
    private readonly RepeatableAction _synchronizeAllPropertiesSoon;

    public object Source { get; }
    public ObjectBinder? Parent { get; }
    public object Target { get; }
    protected Binder Binder { get; }
    protected IEnumerable<PropertyInfo> SourceProperties { get; set; }
    protected object Lock { get; set; } = new object();

    /// <summary>
    /// Holds the properties named by PropertyChanged until the next selective sync. It is guarded
    /// by its own lock, not Lock, so event handlers need not wait for a running sync.
    /// </summary>
    private Dictionary<string, PropertyInfo> _selectedProperties = new Dictionary<string, PropertyInfo>();
    private object _selectedPropertiesLock = new object();
    /// <summary>
    /// Maps each property name to the child binder of the object that property holds.
    /// </summary>
    private readonly Dictionary<string, ObjectBinder> _boundPropertyChildren = new Dictionary<string, ObjectBinder>();
    /// <summary>
    /// For each enumerable property, holds one binder per bound item, and each binder's Source is
    /// that item.
    /// </summary>
    private readonly Dictionary<string, IList<ObjectBinder>> _boundEnumerablePropertyChildren = new Dictionary<string, IList<ObjectBinder>>();
    /// <summary>
    /// Stores declared property types for which Binder.TryBind has failed, so later syncs copy
    /// values of those types without trying to spawn again.
    /// </summary>
    private readonly HashSet<Type> _notBindableTypes = new HashSet<Type>();
    /// <summary>
    /// Records which observable instance is registered per property name, so a sync that sees the
    /// same instance does not register it a second time.
    /// </summary>
    private Dictionary<string, INotifyPropertyChanged> _registeredPropertyChangedNotify = new Dictionary<string, INotifyPropertyChanged>();
    private Dictionary< string, INotifyCollectionChanged> _registeredCollectionChangeNotify = new Dictionary<string, INotifyCollectionChanged>();


    protected abstract void SetTargetProperty(string propertyName, object? value);
    protected abstract object? GetTargetProperty(string propertyName);
    protected abstract bool TargetPropertyExists(string propertyName);

    /// <summary>
    /// Only targets that implement IDictionary&lt;string, object&gt; are supported. For any other
    /// target this returns false, and Binder.TryBind then despawns and disposes it.
    /// </summary>
    public static bool TryBind(Binder binder, object source, object target, ObjectBinder? parent, out ObjectBinder? objectBinder)
    {
        if (target is IDictionary<string, object> targetDictionary)
        {
            objectBinder = new DictionaryObjectBinder(binder, source, targetDictionary, parent);
            return true;
        }
        else
        {
            objectBinder = null;
            return false;
        }
    }


    // Target will be disposed if it is IDisposable.
    protected ObjectBinder(Binder binder, object source, object target, ObjectBinder? parent = null)
    {
        _synchronizeSelectedPropertiesSoon = new RepeatableAction(SynchronizeSelectedProperties, 250);
        _synchronizeAllPropertiesSoon = new RepeatableAction(SynchronizeAllProperties, 250);
        Source = source;
        Target = target;
        Parent = parent;
        Binder = binder;
        _disposableSafe = new DisposableSafe(this);
        // Indexers are excluded because GetValue on them needs index arguments. DeclaredOnly
        // leaves inherited properties out of synchronization.
        SourceProperties = source.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public | BindingFlags.DeclaredOnly).Where(p => p.GetIndexParameters().Length == 0).ToArray();
        if (Source is INotifyPropertyChanged sourceNotifyPropertyChanged)
        {
            // This subscription holds a strong reference and is removed in DisposeManaged.
            sourceNotifyPropertyChanged.PropertyChanged += SourcePropertyChanged_PropertyChanged;
        }

        // The abstract overrides run here, before the body of the derived constructor runs, and
        // the target and its child binders are filled before construction returns.
        SynchronizeAllProperties();    
    }

    private void SourcePropertyChanged_PropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        if (_disposableSafe.IsDisposed)
        {
            return;
        }
        // A null or blank name means any property may have changed.
        if (String.IsNullOrWhiteSpace(e.PropertyName))
        {
            _synchronizeAllPropertiesSoon.CallDelayed();
            return;
        }
        // A name that is not among SourceProperties, for example an inherited property, falls back
        // to a full resync.
        PropertyInfo? property = SourceProperties.FirstOrDefault( ( sp ) => sp.Name ==  e.PropertyName );
        if( property != null )
        {
            // Just update the single property (which might be an object or collection.
            lock( _selectedPropertiesLock )
            {
                // The property is already pending, and the queued run reads its current value, so
                // it needs no second queue.
                if (_selectedProperties.ContainsKey(property.Name))
                {
                    return;
                }
                _selectedProperties.Add( property.Name, property );
            }
            _synchronizeSelectedPropertiesSoon.CallDelayed();
        }
        else
        {
            _synchronizeAllPropertiesSoon.CallDelayed();
        }
    }

    private void SynchronizeSelectedProperties()
    {
        PropertyInfo[] properties;
        // Get them all and then release then so the lock doesn't expand.
        lock( _selectedPropertiesLock )
        {
            // The set is copied and cleared under the lock, so names that arrive during the loop
            // below queue a fresh run.
            properties = _selectedProperties.Values.ToArray();
            _selectedProperties.Clear();
        }
        foreach( PropertyInfo property in properties )
        {
            SynchronizeProperty(property);
        }
    }

    private void SynchronizeAllProperties()
    {
        // SynchronizeProperty takes Lock again, and C# lock is reentrant on the same thread, so
        // the nesting does not deadlock.
        lock (Lock)
        {
            foreach (var property in SourceProperties)
            {
                SynchronizeProperty(property);
            }
        }
    }

    private void SynchronizeProperty(PropertyInfo property)
    {
        lock (Lock)
        {
            if (_disposableSafe.IsDisposed) { return; }
            if (Binder.IgnoreTypes.Contains(property.PropertyType)) { return; }
            if (Binder.BindExistingOnly
                && !TargetPropertyExists(property.Name)
                && !Binder.BindAllProperties.Contains(property.DeclaringType!))
            {
                return;
            }
            var notBindableAttribute = (Attributes.NotDataInfoBindableAttribute?)property.GetCustomAttribute(typeof(Attributes.NotDataInfoBindableAttribute));
            if (notBindableAttribute != null)
            {
                return;
            }

            object? sourcePropertyValue;
            try
            {
                // Reflection wraps a getter's exception in TargetInvocationException, so the inner
                // exception is logged and the property is skipped for this sync.
                sourcePropertyValue = property.GetValue(Source);
            }
            catch( Exception e )
            {
                _trace.Information(e.InnerException ?? e, "Error getting property value of '{propertyName}' on '{sourceType}'.", property.Name, Source.GetType());
                return;
            }
            // A string is also IEnumerable. For an empty string, TryBindEnumerableProperty returns
            // false, so the string falls through and is copied as a value.
            if (sourcePropertyValue is IEnumerable enumerableValue
                && TryBindEnumerableProperty(property, enumerableValue))
            {
                return;
            }
            // This also disposes a child binder whose source has been replaced, before deciding
            // how to copy the new value.
            if (TryBindProperty(property, sourcePropertyValue))
            {
                return;
            }

            // Could not create child binder, so copy its value - or set a converted valued.
            if (sourcePropertyValue == null)
            {
                // A null value clears the target entry and drops the property's item binders and
                // its notification bookkeeping, so a later non-null value rebinds from scratch.
                SetTargetProperty(property.Name, sourcePropertyValue);
                if (_boundEnumerablePropertyChildren.TryGetValue(property.Name, out IList<ObjectBinder>? oldItemBinders))
                {
                    foreach (var oldItemBinder in oldItemBinders)
                    {
                        oldItemBinder.Dispose();
                    }
                    _boundEnumerablePropertyChildren.Remove(property.Name);
                }
                // NOTE this will leave behind registrations that have been changed.
                _registeredCollectionChangeNotify.Remove(property.Name);
                _registeredPropertyChangedNotify.Remove(property.Name);
                return;
            }
            // This path is reached when item binding failed for a property declared exactly as
            // IEnumerable<T> and a converter exists for T. For example, items {a, null, b} become
            // an object[] of {Convert(a), null, Convert(b)}.
            if (property.PropertyType.IsGenericType
                && property.PropertyType.GetGenericTypeDefinition() == typeof(IEnumerable<>)
                && Binder.Converters.TryGetValue(property.PropertyType.GetGenericArguments()[0], out var converter))
            {
                var enumerableSource = (IEnumerable)sourcePropertyValue;
                var convertedValues = new ArrayList();
                foreach (var x in enumerableSource)
                {
                    if( x != null )
                    {
                        convertedValues.Add(converter.Convert(x));
                    }
                    else
                    {
                        convertedValues.Add(null);
                    }
                }
                // A new array is written on every sync, and under DictionaryObjectBinder's
                // Object.Equals check a new array never equals the stored one.
                SetTargetProperty(property.Name, convertedValues.ToArray());
                if (enumerableSource is INotifyCollectionChanged sourceCollectionChanged)
                {
                    if (!_registeredCollectionChangeNotify.TryGetValue(property.Name, out INotifyCollectionChanged? currentCollectionChangedNotify)
                        || currentCollectionChangedNotify != sourceCollectionChanged)
                    {
                        // The handler is static and receives this binder as its first argument,
                        // and any change in the collection triggers a full resync.
                        WeakEventHandler<NotifyCollectionChangedEventArgs>.Register<INotifyCollectionChanged, ObjectBinder>(
                            sourceCollectionChanged,
                            (sender, eh, eht) => { sender.CollectionChanged += eht.CallEvent; },
                            (sender, eh, eht) => { sender.CollectionChanged -= eht.CallEvent; },
                            this,
                            SourceProperty_CollectionChanged);
                        // If a later sync sees a different collection instance, the registration
                        // is made again for that instance.
                        _registeredCollectionChangeNotify[property.Name] = sourceCollectionChanged;
                    }
                }
            }
            else
            {
                // Convert.
                if (Binder.Converters.TryGetValue(property.PropertyType, out var valueConverter))
                {
                    sourcePropertyValue = valueConverter.Convert(sourcePropertyValue);
                }

                SetTargetProperty(property.Name, sourcePropertyValue);
                // The converted value is the one tested, so an observable object returned by a
                // converter is also watched for changes.
                if (sourcePropertyValue is INotifyPropertyChanged sourcePropertyChanged)
                {
                    if ( !_registeredPropertyChangedNotify.TryGetValue(property.Name, out INotifyPropertyChanged? currentPropertyChangedNotify) 
                        || currentPropertyChangedNotify != sourcePropertyChanged )
                    {
                        WeakEventHandler<PropertyChangedEventArgs>.Register<INotifyPropertyChanged, ObjectBinder>(
                            sourcePropertyChanged,
                            (sender, eh, eht) => { sender.PropertyChanged += eht.CallEvent; },
                            (sender, eh, eht) => { sender.PropertyChanged -= eht.CallEvent; },
                            this,
                            SourceProperty_PropertyChanged);
                        _registeredPropertyChangedNotify[property.Name] = sourcePropertyChanged;
                    }
                }
            }
        }
    }

    /// <summary>
    /// Returns true when a child binder owns the value. An existing child is kept only while the
    /// value Equals its Source; otherwise the child is disposed and a new bind is tried. A failed
    /// bind marks the declared type as not bindable, so later values of that type are copied even
    /// when their runtime type could bind.
    /// </summary>
    private bool TryBindProperty(PropertyInfo property, object? sourcePropertyValue)
    {
        if (_boundPropertyChildren.TryGetValue(property.Name, out ObjectBinder? currentPropertyChild))
        {
            if (sourcePropertyValue == null || !sourcePropertyValue.Equals(currentPropertyChild.Source))
            {
                _boundPropertyChildren.Remove(property.Name);
                currentPropertyChild.Dispose();
            }
            else
            {
                return true;
            }
        }
        if (sourcePropertyValue != null
            && !_notBindableTypes.Contains(property.PropertyType))
        {
            if (Binder.TryBind(sourcePropertyValue, this, out var propertyBinder))
            {
                _boundPropertyChildren[property.Name] = propertyBinder!;
                return true;
            }
            else
            {
                _notBindableTypes.Add(property.PropertyType);
            }
        }
        return false;
    }

    private bool TryBindEnumerableProperty(PropertyInfo property, IEnumerable sourceValues)
    {
        // The items are snapshotted once, and OfType<object> drops null items.
        IEnumerable<object> values = sourceValues.OfType<object>().ToArray();
        IEnumerable<object> currentTargetValues = (GetTargetProperty(property.Name) as IEnumerable)?.OfType<object>().ToArray() ?? new object[0];
        IEnumerable<object> creates = values;

        if (_boundEnumerablePropertyChildren.TryGetValue(property.Name, out IList<ObjectBinder>? itemBinders))
        {
            var currentBoundValues = itemBinders.Select(b => b.Source).ToArray();
            // Except compares with Equals and GetHashCode and removes duplicates, so a source of
            // [a, a] binds a only once. For example, bound {a, b} with current values {b, c}
            // creates {c} and removes {a}.
            creates = values.Except(currentBoundValues).ToArray();
            // Remove binders that are no longer in the collection (and dispose them).
            object[] boundValuesToRemove = currentBoundValues.Except(values).ToArray();
            foreach (var x in boundValuesToRemove)
            {
                var binder = itemBinders.FirstOrDefault(b => b.Source == x);
                if (binder != null)
                {
                    itemBinders.Remove(binder);
                    binder.Dispose();
                }
            }
        }
        else
        {
            // On the first bind, the new list is stored at once, so it stays registered even if
            // binding later fails.
            itemBinders = new List<ObjectBinder>();
            _boundEnumerablePropertyChildren.Add(property.Name, itemBinders);
        }

        // Nothing to create... happy dance
        if (!creates.Any())
        {
            // An empty source writes an empty array. If items exist but none are new, the existing
            // item binders already cover them and true is returned.
            if (!values.Any())
            {
                if (property.PropertyType == typeof(string))
                {
                    return false;
                }
                // Just set it to an empty array.
                SetTargetProperty(property.Name, new object[0]);
            }
            return true;
        }
        foreach (object value in creates)
        {
            // Binding is all-or-nothing: if one item cannot be bound, every binder for the
            // property, including earlier ones, is disposed. Returning false then lets
            // SynchronizeProperty copy or convert the collection instead.
            if (Binder.TryBind(value, this, out var itemBinder))
            {
                itemBinders.Add(itemBinder!);
            }
            else
            {
                foreach (var createdBinder in itemBinders)
                {
                    createdBinder.Dispose();
                }
                itemBinders.Clear();
                return false;
            }
        }

        // If the values are observable then make sure any notifications update.
        if (sourceValues is INotifyCollectionChanged sourceCollectionChanged)
        {
            if (!_registeredCollectionChangeNotify.TryGetValue(property.Name, out INotifyCollectionChanged? currentCollectionChangedNotify) 
                || currentCollectionChangedNotify != sourceCollectionChanged)
            {
                WeakEventHandler<NotifyCollectionChangedEventArgs>.Register<INotifyCollectionChanged, ObjectBinder>(
                    sourceCollectionChanged,
                    (sender, eh, eht) => { sender.CollectionChanged += eht.CallEvent; },
                    (sender, eh, eht) => { sender.CollectionChanged -= eht.CallEvent; },
                    this,
                    SourceProperty_CollectionChanged);
                _registeredCollectionChangeNotify[property.Name] = sourceCollectionChanged;
            }
        }

        return true;
    }


    // This is here so we don't register a dead handler - the event args will vanish on resurrection if there is no listener.
    private static void SourceProperty_CollectionChanged(ObjectBinder me, object? sender, NotifyCollectionChangedEventArgs e)
    {
        // Events can still arrive after disposal, so the handler ignores them rather than queueing
        // work.
        if (me._disposableSafe.IsDisposed)
        {
            return;
        }
        me._synchronizeAllPropertiesSoon.CallDelayed();
    }
    private static void SourceProperty_PropertyChanged(ObjectBinder me, object? sender, PropertyChangedEventArgs e)
    {
        if (me._disposableSafe.IsDisposed)
        {
            return;
        }
        me._synchronizeAllPropertiesSoon.CallDelayed();
    }

    #region Implement IDisposable
    public void Dispose()
    {
        _disposableSafe.Dispose();
    }

    public virtual void DisposeManaged()
    {
        // This removes the strong subscription made in the constructor.
        if( Source is INotifyPropertyChanged sourceNotifyPropertyChanged )
        {
            sourceNotifyPropertyChanged.PropertyChanged -= SourcePropertyChanged_PropertyChanged;
        }
        _synchronizeAllPropertiesSoon.Dispose();
        _synchronizeSelectedPropertiesSoon.Dispose();
        // Each child binder is disposed in turn, and each one despawns and disposes its own
        // target.
        lock (Lock)
        {
            foreach (var v in _boundPropertyChildren)
            {
                v.Value.Dispose();
            }
            _boundPropertyChildren.Clear();
            _notBindableTypes.Clear();

            foreach (var i in _boundEnumerablePropertyChildren)
            {
                foreach (var v in i.Value)
                {
                    v.Dispose();
                }
            }
            _boundEnumerablePropertyChildren.Clear();

            _registeredCollectionChangeNotify.Clear();
            _registeredPropertyChangedNotify.Clear();
            // This binder owns the target, so it is despawned and then disposed, in the same order
            // Binder.TryBind uses for a target it could not bind.
            Binder.DespawnFunction?.Invoke(Target);
            if( Target is IDisposable disposableTarget )
            {
                disposableTarget.Dispose();
            }
        }
    }

    public virtual void DisposeNative()
    {
    }
    #endregion

    private static ILogger _trace = Log.ForContext<ObjectBinder>();
}
