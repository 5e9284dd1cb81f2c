/*
 * Fixed-size byte buffers that move between native memory and managed arrays. NativeData512 copies
 * 512 bytes in either direction, while NativeData512_x5 only reads five such blocks (2560 bytes).
 */
using System;
using System.Text;
using CyriLio.Interfaces;

namespace CyriLio.Info.Acs
{
    public struct NativeData512 : IFromNative, IToNative
    {
        /// <summary>
        /// Null in a default-constructed struct until the constructor or FromNative assigns it.
        /// </summary>
        private byte[] _dataValue;
        public byte[] Data => _dataValue;

        public NativeData512(byte[] theData)
        {
            _dataValue = theData;
        }

        public void FromNative(nint thePtr)
        {
            // Replaces the array with a fresh 512-byte copy read from offset 0 of thePtr.
            _dataValue = CyriLio.Util.Memory.Ptr.GetBytes(thePtr, 0, 512, false);
        }

        public int FromSizeOf()
        {
            return 512;
        }

        public void ToNative(nint thePtr)
        {
            CyriLio.Util.Memory.Ptr.Copy(Data, thePtr, 512, false);
        }

        public int ToSizeOf()
        {
            return 512;
        }
    }

    public struct NativeData512_x5 : IFromNative
    {
        private byte[] _dataValue;
        public byte[] Data => _dataValue;

        public NativeData512_x5(byte[] theData)
        {
            _dataValue = theData;
        }

        public void FromNative(nint thePtr)
        {
            // Reads 512 * 5 = 2560 bytes, the same product FromSizeOf reports.
            _dataValue = CyriLio.Util.Memory.Ptr.GetBytes(thePtr, 0, 512 * 5, false);
        }

        public int FromSizeOf()
        {
            return 512 * 5;
        }
    }
}
