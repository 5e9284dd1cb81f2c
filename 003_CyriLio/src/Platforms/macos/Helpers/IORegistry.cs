/*
 * Wraps IOKit I/O Registry objects in disposable Service instances and walks them lazily.
 * GetMatchingServices builds a matching dictionary from a name, and a private enumerator pulls
 * each match from the native iterator and wraps it in a new Service. A Service queries one
 * registry entry (name, path, ID, properties) and walks up to its parents or down to its children
 * in the IOService plane, reaching the children through the same enumerator. Both types release
 * their native object once, on Dispose or finalization, and zero the handle so the checked members
 * then throw ObjectDisposedException.
 */
using System.Collections;
using System.Runtime.Versioning;

namespace CyriLio.Platforms.macos.Helpers;

[SupportedOSPlatform("macos")]
public static class IORegistry
{
    /// <summary>
    /// Nothing runs until the caller enumerates. The enumerator, and with it the native iterator,
    /// is released when the loop ends or the caller stops early. Each yielded Service is a new
    /// wrapper that is not disposed here.
    /// </summary>
    public static IEnumerable<Service> GetMatchingServices(string serviceName)
    {
        using var enumerator = new ServiceEnumerator(serviceName);
        while (enumerator.MoveNext())
        {
            yield return enumerator.Current!;
        }
    }

    #region class ServiceEnumerator

    /// <summary>
    /// Walks a native IOKit iterator and hands out one Service per entry. It owns the iterator and
    /// releases it on dispose.
    /// </summary>
    private sealed class ServiceEnumerator : IEnumerator<Service>
    {
        private nint _iterator;
        private Service? _current;
        private bool _disposed = false;

        internal ServiceEnumerator(string serviceName)
        {
            // An empty name also throws ArgumentNullException, not ArgumentException.
            if (string.IsNullOrEmpty(serviceName))
            {
                throw new ArgumentNullException(nameof(serviceName));
            }

            nint matchingDict = IOKit.IOServiceMatching(serviceName);
            if (matchingDict == IntPtr.Zero)
            {
                throw new Exception("Failed to create matching dictionary for " + serviceName + ".");
            }

            // The zero first argument selects the default main port.
            int result = IOKit.IOServiceGetMatchingServices(IntPtr.Zero, matchingDict, out _iterator);
            // Only a zero result together with a nonzero iterator counts as success. Either
            // failure throws, with both values in the message.
            if (result != 0 || _iterator == IntPtr.Zero)
            {
                throw new Exception($"Failed to get matching services for '{serviceName}'. (result={result}, iterator={_iterator})");
            }
        }

        /// <summary>
        /// Takes ownership of an iterator obtained elsewhere, such as a child iterator. No zero
        /// check is made here, but MoveNext throws ObjectDisposedException on a zero handle.
        /// </summary>
        internal ServiceEnumerator(nint iterator)
        {
            _iterator = iterator;
        }

        public bool MoveNext()
        {
            if (_iterator == IntPtr.Zero)
            {
                throw new ObjectDisposedException(nameof(ServiceEnumerator));
            }

            // IOIteratorNext returns zero once the iterator is exhausted, which ends enumeration.
            // Current keeps the last Service.
            nint serviceRef = IOKit.IOIteratorNext(_iterator);
            if (serviceRef == IntPtr.Zero)
            {
                return false;
            }
            // Each step makes a fresh Service, and the enumerator does not dispose the previous
            // one.
            _current = new(serviceRef);
            return true;
        }

        /// <summary>
        /// Rewinds the native iterator to its start. Current reads as null until the next MoveNext.
        /// </summary>
        public void Reset()
        {
            if (_iterator == IntPtr.Zero)
            {
                throw new ObjectDisposedException(nameof(ServiceEnumerator));
            }

            IOKit.IOIteratorReset(_iterator);
            _current = null;
        }

        /// <summary>
        /// Before the first MoveNext, or after Reset, this is null despite the non-nullable type.
        /// </summary>
        public Service Current => _current!;
        object? IEnumerator.Current => Current;

        /// <summary>
        /// Runs at most once. The disposing flag is not consulted, because the only resource is the
        /// native iterator, which is released on both the Dispose and finalizer paths.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (_iterator != IntPtr.Zero)
                {
                    IOKit.IOObjectRelease(_iterator);
                    _iterator = IntPtr.Zero;
                }
                _disposed = true;
            }
        }

        public void Dispose()
        {
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }

        ~ServiceEnumerator()
        {
            Dispose(disposing: false);
        }
    }

    #endregion
    #region class Service

    /// <summary>
    /// Holds one registry object. The constructor rejects zero, so a zero handle later means the
    /// object was disposed.
    /// </summary>
    public sealed class Service : IDisposable
    {
        private nint _service = 0;
        private bool _disposed = false;

        internal Service(nint service)
        {
            if (service == IntPtr.Zero)
            {
                throw new ArgumentNullException(nameof(service));
            }
            _service = service;
        }

        public bool ConformsTo(string className)
            => IOKit.IOObjectConformsTo(_service, className);

        /// <summary>
        /// Get the name of the service.
        /// </summary>
        public string GetName()
        {
            if (_service == IntPtr.Zero)
            {
                throw new ObjectDisposedException(nameof(Service));
            }
            return IOKit.IORegistryEntryGetName(_service);
        }

        /// <summary>
        /// The plane defaults to IOService, the same plane that GetParent and GetChildren walk.
        /// </summary>
        public string GetPath(string plane = "IOService")
        {
            if (_service == IntPtr.Zero)
            {
                throw new ObjectDisposedException(nameof(Service));
            }
            return IOKit.IORegistryEntryGetPath(_service, plane);
        }

        public ulong GetRegistryID()
        {
            if (_service == IntPtr.Zero)
            {
                throw new ObjectDisposedException(nameof(Service));
            }
            return IOKit.IORegistryEntryGetRegistryEntryID(_service);
        }

        /// <summary>
        /// Returns null when the entry has no such key, and throws NotSupportedException when the
        /// value cannot be wrapped.
        /// </summary>
        public CoreFoundation.CFValueType? GetProperty(string key)
        {
            if (_service == IntPtr.Zero)
            {
                throw new ObjectDisposedException(nameof(Service));
            }
            if (string.IsNullOrEmpty(key))
            {
                throw new ArgumentNullException(nameof(key));
            }

            using CoreFoundation.CFString cfKey = key;
            // The CFString key lives only for this call and is disposed by the using declaration.
            // The two zero arguments pass the default allocator and no options.
            nint value = IOKit.IORegistryEntryCreateCFProperty(_service, cfKey.Handle.DangerousGetHandle(), IntPtr.Zero, 0);
            if (value == IntPtr.Zero)
            {
                // key not found
                return null;
            }

            try
            {
                // Marked Owned, so the returned wrapper takes over the reference created by the
                // call. If wrapping throws, each catch releases the value so the reference is not
                // kept.
                return CoreFoundation.CFValueType.Create(value, CoreFoundation.HandleOwnerships.Owned);
            }
            catch (ArgumentException ex)
            {
                // An ArgumentException from Create is reported as NotSupportedException with the
                // original as inner exception. Other exceptions are rethrown unchanged after the
                // release.
                CoreFoundation.CFRelease(value);

                // value type is unsupported
                throw new NotSupportedException($"Failed to create {nameof(CoreFoundation.CFValueType)} for property '{key}'.", ex);
            }
            catch
            {
                CoreFoundation.CFRelease(value);
                throw;
            }
        }

        /// <summary>
        /// Returns all properties of the entry as one owned dictionary. Unlike GetProperty, failure
        /// throws instead of returning null.
        /// </summary>
        public CoreFoundation.CFDictionary GetProperties()
        {
            if (_service == IntPtr.Zero)
            {
                throw new ObjectDisposedException(nameof(Service));
            }

            int result = IOKit.IORegistryEntryCreateCFProperties(_service, out nint properties, IntPtr.Zero, 0);
            if (result != 0 || properties == IntPtr.Zero)
            {
                throw new Exception("Failed to get properties for service.");
            }
            return new(properties, CoreFoundation.HandleOwnerships.Owned);
        }

        /// <summary>
        /// Returns the parent in the IOService plane as a new Service, or null whenever the call
        /// fails or gives no parent.
        /// </summary>
        public Service? GetParent()
        {
            if (_service == IntPtr.Zero)
            {
                throw new ObjectDisposedException(nameof(Service));
            }

            int result = IOKit.IORegistryEntryGetParentEntry(_service, "IOService", out nint parent);
            if (result != 0 || parent == IntPtr.Zero)
            {
                return null;
            }

            return new Service(parent);
        }

        /// <summary>
        /// Because this is an iterator, the disposal check runs at the first MoveNext, not when the
        /// method is called. Ancestors come nearest first, until GetParent returns null.
        /// </summary>
        public IEnumerable<Service> GetAllParents()
        {
            if (_service == IntPtr.Zero)
            {
                throw new ObjectDisposedException(nameof(Service));
            }

            Service? parent = GetParent();
            while (parent != null)
            {
                // The next parent is fetched before yielding, so the walk survives a caller that
                // disposes the yielded parent. Disposal zeroes its handle, and its GetParent would
                // then throw.
                Service? next = parent.GetParent();
                yield return parent;
                parent = next;
            }
        }

        /// <summary>
        /// As in GetAllParents, the checks and the iterator call are deferred until enumeration
        /// starts, so a failure to get the iterator throws only then.
        /// </summary>
        public IEnumerable<Service> GetChildren()
        {
            if (_service == IntPtr.Zero)
            {
                throw new ObjectDisposedException(nameof(Service));
            }

            int result = IOKit.IORegistryEntryGetChildIterator(_service, "IOService", out nint iterator);
            if (result != 0 || iterator == IntPtr.Zero)
            {
                throw new Exception("Failed to get child iterator for service.");
            }

            // The enumerator takes ownership of the child iterator and releases it when the loop
            // ends or the caller stops.
            using var enumerator = new ServiceEnumerator(iterator);
            while (enumerator.MoveNext())
            {
                yield return enumerator.Current!;
            }
        }

        /// <summary>
        /// Releases the registry object at most once. The finalizer takes the same path, since the
        /// handle is the only resource.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (_service != IntPtr.Zero)
                {
                    IOKit.IOObjectRelease(_service);
                    _service = IntPtr.Zero;
                }
                _disposed = true;
            }
        }

        public void Dispose()
        {
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }

        ~Service()
        {
            Dispose(disposing: false);
        }
    }

    #endregion
}
