/*
 * Base for streams that change one part of another stream's behaviour: every synchronous member
 * and property goes straight to BaseStream, and disposing it also disposes BaseStream.
 */
using System.IO;

namespace CyriLio.IO
{
    /// <summary>
    /// Forwards every Stream member to BaseStream. Disposing it disposes BaseStream; subclasses that
    /// must keep the base open override Close and Dispose (KeepOpenStream, StreamSegment).
    /// </summary>
    public class PassThroughStream : Stream
    {
        public PassThroughStream(Stream baseStream)
        {
            // A null base stream is rejected here, so no member has to check for it later.
            BaseStream = baseStream ?? throw new ArgumentNullException(nameof(baseStream));
        }

        public Stream BaseStream { get; }

        public override bool CanRead => BaseStream.CanRead;
        public override bool CanSeek => BaseStream.CanSeek;
        public override bool CanWrite => BaseStream.CanWrite;
        public override bool CanTimeout => BaseStream.CanTimeout;
        public override long Length => BaseStream.Length;

        public override long Position
        {
            get => BaseStream.Position;
            set => BaseStream.Position = value;
        }

        public override int ReadTimeout
        {
            get => BaseStream.ReadTimeout;
            set => BaseStream.ReadTimeout = value;
        }

        public override int WriteTimeout
        {
            get => BaseStream.WriteTimeout;
            set => BaseStream.WriteTimeout = value;
        }

        /// <summary>
        /// Async reads and writes are not overridden, so Stream's base implementations route them
        /// through these synchronous methods.
        /// </summary>
        public override void Flush() => BaseStream.Flush();
        public override int Read(byte[] buffer, int offset, int count) => BaseStream.Read(buffer, offset, count);
        public override long Seek(long offset, SeekOrigin origin) => BaseStream.Seek(offset, origin);
        public override void SetLength(long value) => BaseStream.SetLength(value);
        public override void Write(byte[] buffer, int offset, int count) => BaseStream.Write(buffer, offset, count);

        /// <summary>
        /// The base stream is disposed only on an explicit Dispose or Close; on the finalizer path,
        /// where disposing is false, it is left alone.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
                BaseStream.Dispose();
            base.Dispose(disposing);
        }
    }
}
