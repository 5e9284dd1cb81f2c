namespace CyriLio.Interfaces
{
    /// <summary>
    /// A native struct that fills itself from unmanaged memory at ptr; FromSizeOf is the byte count read.
    /// </summary>
    public interface IFromNative
    {
        void FromNative(IntPtr ptr);
        int FromSizeOf();
    }

    /// <summary>
    /// A native struct that writes itself to unmanaged memory at ptr; ToSizeOf is the byte count written.
    /// </summary>
    public interface IToNative
    {
        void ToNative(IntPtr ptr);
        int ToSizeOf();
    }

    /// <summary>
    /// A marshalling struct that fills itself from its managed counterpart T.
    /// </summary>
    public interface IFromManaged<T>
    {
        void FromManaged(T managed);
    }

    /// <summary>
    /// A marshalling struct that builds its managed counterpart T.
    /// </summary>
    public interface IToManaged<T>
    {
        T ToManaged();
    }
}
