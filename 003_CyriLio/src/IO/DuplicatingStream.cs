/*
 * Wraps a base stream so that each write also goes to every stream in a set of extra streams, at
 * the same offset wherever those streams can seek. Flush reaches the base and then each extra
 * stream. Disposal closes and disposes the extra streams only when the wrapper was told it owns
 * them.
 */
using BelviRo;
using System.IO;
using System.Security.AccessControl;

namespace CyriLio.IO
{
    public class DuplicatingStream : PassThroughStream
    {
        private Stream[] _duplicateTo;
        private bool _ownsStreamsToDuplicate;
        private bool _disposed = false;

        public DuplicatingStream(Stream baseStream, bool ownsStreamsToDuplicate, params Stream[] streamsToDuplicateTo) 
            : base(baseStream)
        {
            _duplicateTo = streamsToDuplicateTo;
            _ownsStreamsToDuplicate = ownsStreamsToDuplicate;
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            // The position is read before the base write moves it, and a non-seekable base counts
            // as 0. For example, if the base is at 100 and 10 bytes are written, each seekable
            // copy is moved to 100 first and ends at 110.
            long pos = CanSeek ? Position : 0;
            base.Write(buffer, offset, count);

            if (_duplicateTo != null)
            {
                foreach (var stream in _duplicateTo)
                {
                    // A copy that cannot seek simply gets the bytes wherever its own position is.
                    if (stream.CanSeek && stream.Position != pos)
                        stream.Position = pos;
                    stream.Write(buffer, offset, count);
                }
            }
        }

        public override void Flush()
        {
            base.Flush();
            if (_duplicateTo != null)
            {
                foreach (var stream in _duplicateTo)
                    stream.Flush();
            }
        }

        protected override void Dispose(bool disposing)
        {
            // The base is disposed on every call, while _disposed guards only the extra streams so
            // a second Dispose does not close them again.
            base.Dispose(disposing);
            if (!_disposed)
            {
                if (disposing)
                {

                    if (_ownsStreamsToDuplicate && _duplicateTo != null)
                    {
                        foreach (var stream in _duplicateTo)
                        {
                            stream.Close();
                            stream.Dispose();
                        }
                    }
                }
                _disposed = true;
            }
        }
    }
}
