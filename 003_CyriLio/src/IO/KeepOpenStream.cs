/*
 * Wraps a stream and turns Close and Dispose into no-ops, so disposing the wrapper leaves the
 * wrapped stream open.
 */
using System.IO;

namespace CyriLio.IO
{
    public class KeepOpenStream : PassThroughStream
    {
        public KeepOpenStream(Stream baseStream)
            : base(baseStream)
        {
        }

        public override void Close()
        {
        }

        protected override void Dispose(bool disposing)
        {
        }
    }
}
