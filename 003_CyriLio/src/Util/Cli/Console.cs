/*
 * Reads one choice from a set of allowed characters, either as a line from redirected input or by
 * polling keystrokes in an interactive console. It returns the matching entry of allowedChars, so
 * under case-insensitive matching the allowed character's case wins over what was typed.
 * CharComparer supplies ordinal and invariant case-insensitive char equality comparers.
 */
namespace CyriLio.Util.Cli;

public static class Console
{
    public static async Task<char> ReadKeyAsync(
        char[] allowedChars,
        char? defaultOnEnter = null,
        bool requireEnter = true,
        bool ignoreCase = true,
        CancellationToken cancellationToken = default)
    {
        if (System.Console.IsInputRedirected)
        {
            // ReadLine runs on the thread pool; cancellation abandons the wait but does not stop
            // the read.
            string? input = await Task.Run(System.Console.ReadLine).WaitAsync(cancellationToken);

            if (input is null)
            {
                throw new OperationCanceledException("Input stream was closed.");
            }

            // Only a line of exactly one character can match; if allowedChars holds duplicates,
            // the first match wins.
            if (input.Length == 1)
            {
                char inputChar = input[0];

                var matches = allowedChars.Where(ac => ignoreCase
                    ? char.ToUpperInvariant(ac) == char.ToUpperInvariant(inputChar)
                    : ac == inputChar);

                if (matches is not null && matches.Any())
                {
                    return matches.First();
                }
            }

            // Only an empty line selects the default; any other unmatched line throws.
            if (defaultOnEnter is not null && input.Length == 0)
            {
                return defaultOnEnter.Value;
            }

            throw new InvalidOperationException("Invalid input.");
        }

        // The selected character, held until Enter or Backspace.
        char? chord = null;

        while (true)
        {
            // The key state is polled every 100 ms. Cancelling the token makes Task.Delay throw,
            // which ends the method.
            if (System.Console.KeyAvailable)
            {
                var keyInfo = System.Console.ReadKey(intercept: true);

                if ((keyInfo.Modifiers & (ConsoleModifiers.Alt | ConsoleModifiers.Control)) != 0)
                {
                    // Ignoring Alt and Control keys
                    continue;
                }

                // Enter with neither a selection nor a default is ignored.
                if (keyInfo.Key == ConsoleKey.Enter)
                {
                    if (chord is null && defaultOnEnter is not null)
                    {
                        System.Console.WriteLine();
                        return defaultOnEnter.Value;
                    }
                    else if (chord is not null)
                    {
                        System.Console.WriteLine();

                        return chord.Value;
                    }

                    continue;
                }

                if (chord is not null && keyInfo.Key == ConsoleKey.Backspace)
                {
                    // Erase the typed character
                    System.Console.Write("\b \b");
                    chord = null;

                    continue;
                }

                // Once a character is selected, other keys are ignored until Enter or Backspace.
                // The typed key is echoed, not the allowed character that is returned.
                if (chord is null && allowedChars.Where(ac => ignoreCase
                        ? char.ToUpperInvariant(ac) == char.ToUpperInvariant(keyInfo.KeyChar)
                        : ac == keyInfo.KeyChar) is { } matches2
                    && matches2.Any())
                {
                    chord = matches2.First();
                    System.Console.Write(keyInfo.KeyChar);

                    if (!requireEnter)
                    {
                        System.Console.WriteLine();
                        return chord.Value;
                    }
                }
            }

            await Task.Delay(100, cancellationToken);
        }
    }

    /// <summary>
    /// The private constructor limits subclasses to the nested ones, so the two static instances
    /// are the only comparers.
    /// </summary>
    public abstract class CharComparer : IEqualityComparer<char>
    {
        public abstract bool Equals(char x, char y);

        public abstract int GetHashCode(char c);

        private CharComparer()
        {
        }

        public static readonly CharComparer Ordinal = new OrdinalComparer();

        public static readonly CharComparer OrdinalIgnoreCase = new OrdinalIgnoreCaseComparer();

        private sealed class OrdinalComparer : CharComparer
        {
            public override bool Equals(char x, char y) => x == y;

            public override int GetHashCode(char c) => c.GetHashCode();
        }

        private sealed class OrdinalIgnoreCaseComparer : CharComparer
        {
            public override bool Equals(char x, char y) => char.ToUpperInvariant(x) == char.ToUpperInvariant(y);

            /// <summary>
            /// Hashes the invariant uppercase form so that characters equal under Equals share a
            /// hash code.
            /// </summary>
            public override int GetHashCode(char c) => char.ToUpperInvariant(c).GetHashCode();
        }
    }
}
