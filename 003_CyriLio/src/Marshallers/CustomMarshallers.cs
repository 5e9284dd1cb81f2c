/*
 * Holds two stateless marshallers that turn a native string pointer into a managed string, one
 * reading UTF-16 and one UTF-8, each up to the first null terminator. Neither frees the native
 * buffer, so ownership stays with the native side.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.Marshalling;

namespace CyriLio.Marshallers
{
    [CustomMarshaller(typeof(string), MarshalMode.ManagedToUnmanagedOut, typeof(Utf16ConstStringReturnMarshaller))]
    [CustomMarshaller(typeof(string), MarshalMode.UnmanagedToManagedIn, typeof(Utf16ConstStringReturnMarshaller))]
    public static class Utf16ConstStringReturnMarshaller
    {
        /// <summary>
        /// A null pointer yields a null string.
        /// </summary>
        public static unsafe string ConvertToManaged(byte* unmanaged)
            => Marshal.PtrToStringUni((IntPtr)unmanaged);
    }
    [CustomMarshaller(typeof(string), MarshalMode.ManagedToUnmanagedOut, typeof(Utf8ConstStringReturnMarshaller))]
    [CustomMarshaller(typeof(string), MarshalMode.UnmanagedToManagedIn, typeof(Utf8ConstStringReturnMarshaller))]
    public static class Utf8ConstStringReturnMarshaller
    {
        /// <summary>
        /// Same as the UTF-16 form, but decodes UTF-8 bytes, and a null pointer yields null.
        /// </summary>
        public static unsafe string ConvertToManaged(byte* unmanaged)
            => Marshal.PtrToStringUTF8((IntPtr)unmanaged);
    }
}
