/*
 * Exposes a window of a seekable base stream, starting at a fixed offset and spanning a fixed
 * length, as a stream with its own position. Each read or write seeks the base to offset plus
 * position under a lock. Segments that share one base can pass the same lock object, so their
 * seek-then-read pairs do not interleave. Close and Dispose touch the base only when the segment
 * owns it.
 */
using BelviRo;
using System.IO;
using System.Security.AccessControl;

namespace CyriLio.IO
{
    public class StreamSegment : PassThroughStream
    {
        private long _offset;
        private long _length;
        private object _lock;
        private bool _disposed;
        private bool _ownsBase = false;
        private long _position = 0;

        public StreamSegment(Stream baseStream, long offset, long length, bool ownsBaseStream = true, object baseLock = null)
            : base(baseStream)
        {
            // Seeking is required because every read and write repositions the base absolutely.
            if (!this.BaseStream.CanSeek)
                throw new IOException("Base stream must be able to seek.");
            // With no shared lock, the segment makes its own, which only serializes calls on this
            // one segment.
            if (baseLock == null) baseLock = new object();

            _lock = baseLock;
            _offset = offset;
            _length = length;
            _ownsBase = ownsBaseStream;
        }

        public override long Position
        {
            get
            {
                return _position;
            }

            set
            {
                // Positions are not range-checked here: negatives are rejected by Read and Write,
                // and positions at or past the end make Read return 0.
                _position = value;
            }
        }

        public override long Length
        {
            get
            {
                return this._length;
            }
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            switch (origin)
            {
                case SeekOrigin.Begin:
                    this._position = offset;
                    break;
                case SeekOrigin.End:
                    // Relative to the segment's end, not the base's: length 50 with offset -10
                    // gives position 40.
                    this._position = this._length + offset;
                    break;
                case SeekOrigin.Current:
                    this._position += offset;
                    break;
                default:                    
                    break;
            }
            return this._position;
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            if (_position < 0)
                throw new IOException("Position is before the beginning of the stream.");

            if (_position >= _length)
                return 0;

            // The read is clamped to the window. With length 100, position 95 and count 10, count
            // becomes 5.
            if (_position + count > _length)
                count = (int)(_length - _position);

            lock (_lock)
            {
                BaseStream.Seek(_offset + _position, SeekOrigin.Begin);
                int numRead = BaseStream.Read(buffer, offset, count);
                _position += numRead;
                return numRead;
            }
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            if (this._position < 0)
                throw new IOException("Position is before the beginning of the stream.");

            // A write that would run past the window throws before any byte is written, so the
            // segment never grows.
            if (_position + count > _length)
                throw new IOException("Cannot write past end of stream.");

            lock (_lock)
            {
                BaseStream.Seek(_offset + _position, SeekOrigin.Begin);
                BaseStream.Write(buffer, offset, count);
                // The position advances by the full count because Write reports no partial result.
                _position += count;
            }
        }

        public override void Close()
        {
            if (_ownsBase)
            {
                BaseStream.Close();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                // The flag is set first, so a repeated Dispose skips the base.
                _disposed = true;
                if (disposing)
                {
                    if (_ownsBase)
                    {
                        this.BaseStream.Dispose();
                    }
                }
            }
            base.Dispose(disposing);
        }
    }
}
