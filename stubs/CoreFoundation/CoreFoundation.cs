// Stands in for the macOS CoreFoundation binding the macOS helpers were written against (a class
// CoreFoundation holding the CF object wrappers, CFRelease and the run-loop calls); no package
// serves it for plain net10.0. Only what Platforms/macos/Helpers calls is declared here, as
// P/Invoke into the system framework, so it works on macOS and is never called on other systems.
using System.Collections;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

[SupportedOSPlatform("macos")]
public static partial class CoreFoundation
{
    private const string CoreFoundationLibrary = "/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation";

    /// <summary>
    /// Owned: the reference came from a Create or Copy call and is released with the wrapper.
    /// NotOwned: it came from a Get call and stays valid only while its owner lives.
    /// </summary>
    public enum HandleOwnerships
    {
        Owned,
        NotOwned,
    }

    /// <summary>
    /// A CFTypeRef; an owned one is released with CFRelease when the handle is disposed.
    /// </summary>
    public sealed class CFSafeHandle : SafeHandle
    {
        public CFSafeHandle(nint handle, HandleOwnerships ownership)
            : base(nint.Zero, ownsHandle: ownership == HandleOwnerships.Owned)
        {
            SetHandle(handle);
        }

        public override bool IsInvalid => handle == nint.Zero;

        protected override bool ReleaseHandle()
        {
            CFRelease(handle);
            return true;
        }
    }

    /// <summary>
    /// A wrapped CF object; Create picks the wrapper from the object's type id.
    /// </summary>
    public abstract class CFValueType : IDisposable
    {
        protected CFValueType(nint handle, HandleOwnerships ownership)
        {
            if (handle == nint.Zero)
            {
                throw new ArgumentNullException(nameof(handle));
            }
            Handle = new CFSafeHandle(handle, ownership);
        }

        public CFSafeHandle Handle { get; }

        /// <exception cref="ArgumentException">The object is of a type no wrapper exists for.</exception>
        public static CFValueType Create(nint handle, HandleOwnerships ownership)
        {
            if (handle == nint.Zero)
            {
                throw new ArgumentNullException(nameof(handle));
            }
            nuint typeId = CFGetTypeID(handle);
            if (typeId == CFStringGetTypeID()) return new CFString(handle, ownership);
            if (typeId == CFNumberGetTypeID()) return new CFNumber(handle, ownership);
            if (typeId == CFDateGetTypeID()) return new CFDate(handle, ownership);
            if (typeId == CFDictionaryGetTypeID()) return new CFDictionary(handle, ownership);
            if (typeId == CFArrayGetTypeID()) return new CFArray(handle, ownership);
            throw new ArgumentException($"CoreFoundation type id {typeId} is not supported.", nameof(handle));
        }

        public CFString? AsCFString() => this as CFString;
        public CFNumber? AsCFNumber() => this as CFNumber;
        public CFDate? AsCFDate() => this as CFDate;
        public CFDictionary? AsCFDictionary() => this as CFDictionary;

        public void Dispose()
        {
            Handle.Dispose();
            GC.SuppressFinalize(this);
        }
    }

    public sealed class CFString : CFValueType
    {
        public CFString(nint handle, HandleOwnerships ownership) : base(handle, ownership) { }

        public CFString(string value) : base(Create(value), HandleOwnerships.Owned) { }

        private static unsafe nint Create(string value)
        {
            ArgumentNullException.ThrowIfNull(value);
            fixed (char* chars = value)
            {
                return CFStringCreateWithCharacters(nint.Zero, chars, value.Length);
            }
        }

        /// <summary>
        /// A null string gives a null CFString.
        /// </summary>
        public static implicit operator CFString?(string? value) => value is null ? null : new CFString(value);

        public override unsafe string ToString()
        {
            nint length = CFStringGetLength(Handle.DangerousGetHandle());
            if (length == 0)
            {
                return string.Empty;
            }
            var chars = new char[length];
            fixed (char* buffer = chars)
            {
                CFStringGetCharacters(Handle.DangerousGetHandle(), new CFRange(0, length), buffer);
            }
            return new string(chars);
        }
    }

    public sealed class CFNumber : CFValueType
    {
        private const nint kCFNumberSInt64Type = 4;

        public CFNumber(nint handle, HandleOwnerships ownership) : base(handle, ownership) { }

        /// <summary>
        /// A value that does not fit 64 bits exactly (a fraction, for example) converts lossily.
        /// </summary>
        public unsafe long ToInt64()
        {
            long value;
            CFNumberGetValue(Handle.DangerousGetHandle(), kCFNumberSInt64Type, &value);
            return value;
        }
    }

    /// <summary>
    /// A point in time, stored as seconds since 2001-01-01 00:00:00 UTC.
    /// </summary>
    public sealed class CFDate : CFValueType
    {
        private static readonly DateTime AbsoluteTimeEpoch = new(2001, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        public CFDate(nint handle, HandleOwnerships ownership) : base(handle, ownership) { }

        /// <summary>
        /// A local time is converted to UTC; an unspecified one is taken as UTC.
        /// </summary>
        public static explicit operator CFDate(DateTime value)
        {
            DateTime utc = value.Kind == DateTimeKind.Local ? value.ToUniversalTime() : value;
            double seconds = (utc - AbsoluteTimeEpoch).TotalSeconds;
            return new CFDate(CFDateCreate(nint.Zero, seconds), HandleOwnerships.Owned);
        }

        public DateTimeOffset ToDateTimeOffsetUtc()
            => new(AbsoluteTimeEpoch.AddSeconds(CFDateGetAbsoluteTime(Handle.DangerousGetHandle())));
    }

    /// <summary>
    /// Enumerates the elements; each wrapper is valid only while the array lives.
    /// </summary>
    public sealed class CFArray : CFValueType, IEnumerable<CFValueType>
    {
        public CFArray(nint handle, HandleOwnerships ownership) : base(handle, ownership) { }

        public int Count => (int)CFArrayGetCount(Handle.DangerousGetHandle());

        public IEnumerator<CFValueType> GetEnumerator()
        {
            int count = Count;
            for (int i = 0; i < count; i++)
            {
                yield return CFValueType.Create(CFArrayGetValueAtIndex(Handle.DangerousGetHandle(), i), HandleOwnerships.NotOwned);
            }
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public sealed class CFDictionary : CFValueType
    {
        public CFDictionary(nint handle, HandleOwnerships ownership) : base(handle, ownership) { }

        /// <summary>
        /// Returns null when the key is absent; the value is valid only while the dictionary lives.
        /// </summary>
        public CFValueType? GetValueOrDefault(string key)
        {
            using var cfKey = new CFString(key);
            nint value = CFDictionaryGetValue(Handle.DangerousGetHandle(), cfKey.Handle.DangerousGetHandle());
            return value == nint.Zero ? null : CFValueType.Create(value, HandleOwnerships.NotOwned);
        }
    }

    [StructLayout(LayoutKind.Sequential)]
    private readonly struct CFRange
    {
        public readonly nint Location;
        public readonly nint Length;

        public CFRange(nint location, nint length)
        {
            Location = location;
            Length = length;
        }
    }

    /// <summary>
    /// The run-loop mode constant, read from the framework's exported data symbol.
    /// </summary>
    public static readonly Lazy<CFString> kCFRunLoopDefaultMode = new(() =>
    {
        nint library = NativeLibrary.Load(CoreFoundationLibrary);
        nint symbol = NativeLibrary.GetExport(library, "kCFRunLoopDefaultMode");
        return new CFString(Marshal.ReadIntPtr(symbol), HandleOwnerships.NotOwned);
    });

    [DllImport(CoreFoundationLibrary)]
    public static extern void CFRelease(nint cf);

    [DllImport(CoreFoundationLibrary)]
    public static extern nint CFRunLoopGetCurrent();

    [DllImport(CoreFoundationLibrary)]
    public static extern void CFRunLoopAddSource(nint rl, nint source, nint mode);

    /// <summary>
    /// Runs the current thread's run loop until CFRunLoopStop is called on it.
    /// </summary>
    [DllImport(CoreFoundationLibrary)]
    public static extern void CFRunLoopRun();

    [DllImport(CoreFoundationLibrary)]
    public static extern void CFRunLoopStop(nint rl);

    [DllImport(CoreFoundationLibrary)]
    private static extern nuint CFGetTypeID(nint cf);

    [DllImport(CoreFoundationLibrary)]
    private static extern nuint CFStringGetTypeID();

    [DllImport(CoreFoundationLibrary)]
    private static extern nuint CFNumberGetTypeID();

    [DllImport(CoreFoundationLibrary)]
    private static extern nuint CFDateGetTypeID();

    [DllImport(CoreFoundationLibrary)]
    private static extern nuint CFDictionaryGetTypeID();

    [DllImport(CoreFoundationLibrary)]
    private static extern nuint CFArrayGetTypeID();

    [DllImport(CoreFoundationLibrary)]
    private static extern unsafe nint CFStringCreateWithCharacters(nint alloc, char* chars, nint numChars);

    [DllImport(CoreFoundationLibrary)]
    private static extern nint CFStringGetLength(nint theString);

    [DllImport(CoreFoundationLibrary)]
    private static extern unsafe void CFStringGetCharacters(nint theString, CFRange range, char* buffer);

    [DllImport(CoreFoundationLibrary)]
    private static extern unsafe byte CFNumberGetValue(nint number, nint theType, void* valuePtr);

    [DllImport(CoreFoundationLibrary)]
    private static extern nint CFDateCreate(nint allocator, double at);

    [DllImport(CoreFoundationLibrary)]
    private static extern double CFDateGetAbsoluteTime(nint theDate);

    [DllImport(CoreFoundationLibrary)]
    private static extern nint CFArrayGetCount(nint theArray);

    [DllImport(CoreFoundationLibrary)]
    private static extern nint CFArrayGetValueAtIndex(nint theArray, nint idx);

    [DllImport(CoreFoundationLibrary)]
    private static extern nint CFDictionaryGetValue(nint theDict, nint key);
}
