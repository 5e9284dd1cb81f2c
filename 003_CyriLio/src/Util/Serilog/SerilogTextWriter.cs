/*
 * Adapts TextWriter output to Serilog by collecting characters into a line buffer and logging each
 * completed non-empty line, at Error level when constructed with isError and at Information level
 * otherwise.
 */
using Serilog;
using System.Text;
namespace CyriLio.Util.Serilog
{
    public sealed class SerilogTextWriter : TextWriter
    {
        private readonly ILogger _logger;
        private readonly bool _isError;
        private readonly StringBuilder _buffer = new StringBuilder();

        public SerilogTextWriter(ILogger logger, bool isError)
        {
            _logger = logger ?? throw new ArgumentNullException(nameof(logger));
            _isError = isError;
        }

        public override Encoding Encoding => Encoding.UTF8;

        /// <summary>
        /// Carriage returns are dropped and a newline ends the line, so "a\r\nb" logs "a" and
        /// leaves "b" buffered until a later newline or WriteLine.
        /// </summary>
        public override void Write(char value)
        {
            if (value == '\n')
            {
                FlushLine();
            }
            else if (value != '\r')
            {
                _buffer.Append(value);
            }
        }

        public override void Write(string? value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return;
            }
            foreach (var c in value!)
            {
                Write(c);
            }
        }

        public override void WriteLine()
        {
            FlushLine();
        }

        public override void WriteLine(string? value)
        {
            Write(value);
            FlushLine();
        }

        /// <summary>
        /// Empty lines are skipped; the text is passed as the {Message} property, so braces in it
        /// are not read as template placeholders.
        /// </summary>
        private void FlushLine()
        {
            if (_buffer.Length == 0)
            {
                return;
            }

            var message = _buffer.ToString();
            _buffer.Clear();

            message = message.TrimEnd('\r', '\n');
            if (message.Length == 0)
            {
                return;
            }

            if (_isError)
            {
                _logger.Error("{Message}", message);
            }
            else
            {
                _logger.Information("{Message}", message);
            }
        }
    }
}
