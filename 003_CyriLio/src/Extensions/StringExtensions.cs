using BelviRo;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.Versioning;
using System.Text;
using System.Text.RegularExpressions;

namespace CyriLio.Extensions;

/// <summary>
/// String extensions.
/// </summary>
[SuppressMessage("Design", "CA1003:Use generic event handler instances", Justification = "<Pending>")]
public static class StringExtensions
{
    /// <summary>
    /// Matches a leading double backslash followed by a letter or digit, so "\\server\share" counts
    /// as UNC while "\\?\" and "\\.\" prefixes do not.
    /// </summary>
    static Regex _uncRegEx = new Regex(@"^\\\\[A-Z0-9]", RegexOptions.IgnoreCase | RegexOptions.Compiled);

    // Regex for \, \\?\, \\.\, \??\ followed by anything except a slash or backslash
    static Regex _rootRegEx = new Regex(@"^(\\\\\?\\)?(\\\\\.\\)?(\\\?\?\\)?[^\\/]+\\?$", RegexOptions.IgnoreCase | RegexOptions.Compiled);
    /// <summary>
    /// Strips only a leading volume part: a GLOBALROOT harddisk volume, a volume GUID or a drive
    /// behind "\\?\", "\\.\" or "\??\"; a bare drive letter followed by a backslash; or a plain
    /// "\Device\HarddiskVolumeN" kernel name.
    /// </summary>
    static Regex _volumePathRegex = new Regex(@"^(((\\\\[.?]\\|\\\?\?\\)((GLOBALROOT\\Device\\HarddiskVolume\d+)|(Volume\{[a-f0-9]{8}-([a-f0-9]{4}-){3}[a-f0-9]{12}\})|([A-Z]:)))|([A-Z]:(?=\\))|(\\Device\\HarddiskVolume\d+))", RegexOptions.IgnoreCase | RegexOptions.Compiled);
    static Regex _poolPartComponentRegEx = new Regex(@"PoolPart\.[A-F0-9]{8}(?:-[A-F0-9]{4}){3}-[A-F0-9]{12}", RegexOptions.IgnoreCase | RegexOptions.Compiled);
    /// <summary>
    /// The lookbehind leaves "PoolPart." out of the match, so only the GUID text is returned.
    /// </summary>
    static Regex _poolPartUidRegEx = new Regex(@"(?<=PoolPart\.)[A-F0-9]{8}(?:-[A-F0-9]{4}){3}-[A-F0-9]{12}", RegexOptions.IgnoreCase | RegexOptions.Compiled);

    // Fetches the drive letter of a path as a group, also behind an extended or device path prefix.
    static Regex _driveRegEx = new Regex(@"^(?:\\\\(?:\?|\.)\\)?([A-Z]:)", RegexOptions.IgnoreCase | RegexOptions.Compiled);

    /// <summary>
    /// Returns the path without the alternate stream.
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <returns></returns>
    [SupportedOSPlatform("windows")]
    public static string RemoveAlternateStream(this string pathFullName)
    {
        // The colon search starts one past this offset, so a drive colon is never taken for a
        // stream separator. With "\\?\C:\a.txt:s" the offset is 5, the search starts at 6, and the
        // colon at index 12 is found.
        var pathFullNameOffset = 0;
        if (Regex.IsMatch(pathFullName, @"^\\\\(\?|\.)\\[A-Z]:", RegexOptions.IgnoreCase))
        {
            // This is a extended- or device path. Skip offset of 4 chars "\\?\" or "\\.\" plus further 1 char for the drive letter.
            pathFullNameOffset = 5;
        }
        // Both checks anchor at the start, so they never match the same input; a drive path starts
        // the search at index 2, just past "C:".
        if (Regex.IsMatch(pathFullName, @"^[A-Z]:", RegexOptions.IgnoreCase))
        {
            // This is a drive path (no need to go into loop below and possibly remove drive letter for path "C:").
            pathFullNameOffset = 1;
        }
        // Any later colon is treated as the stream separator; the stream type suffix, as in
        // "::$DATA", is cut off along with the name.
        var index = pathFullName.IndexOf(':', pathFullNameOffset + 1);

        if (index < 0)
        {
            return pathFullName;
        }

        // Everything from the separator colon onward is dropped, e.g. "C:\a.txt:s" becomes
        // "C:\a.txt".
        return pathFullName[..index];
    }

    /// <summary>
    /// Returns the path without the alternate stream.
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <param name="isAlternateStream">Indicates if given path was an alternate stream path.</param>
    /// <returns></returns>
    [SupportedOSPlatform("windows")]
    public static string RemoveAlternateStream(this string pathFullName, out bool isAlternateStream)
    {
        var pathFullNameOffset = 0;
        if (Regex.IsMatch(pathFullName, @"^\\\\(\?|\.)\\[A-Z]:", RegexOptions.IgnoreCase))
        {
            // This is a extended- or device path. Skip offset of 4 chars "\\?\" or "\\.\" plus further 1 char for the drive letter.
            pathFullNameOffset = 5;
        }
        if (Regex.IsMatch(pathFullName, @"^[A-Z]:", RegexOptions.IgnoreCase))
        {
            // This is a drive path (no need to go into loop below and possibly remove drive letter for path "C:").
            pathFullNameOffset = 1;
        }
        // Uses the same offset rule as the overload above, so both report the same stream
        // boundary.
        var index = pathFullName.IndexOf(':', pathFullNameOffset + 1);

        if (index < 0)
        {
            isAlternateStream = false;
            return pathFullName;
        }

        isAlternateStream = true;
        return pathFullName[..index];
    }

    /// <summary>
    /// Determines if given <paramref name="pathFullName"/> is an alternate stream.
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <returns></returns>
    [SupportedOSPlatform("windows")]
    public static bool IsAlternateStream(this string pathFullName)
    {
        var pathFullNameOffset = 0;
        if (Regex.IsMatch(pathFullName, @"^\\\\(\?|\.)\\[A-Z]:", RegexOptions.IgnoreCase))
        {
            // This is a extended- or device path. Skip offset of 4 chars "\\?\" or "\\.\" plus further 1 char for the drive letter.
            pathFullNameOffset = 5;
        }
        if (Regex.IsMatch(pathFullName, @"^[A-Z]:", RegexOptions.IgnoreCase))
        {
            // This is a drive path (skip the drive letter colon of e.g. "C:").
            pathFullNameOffset = 1;
        }
        // A UNC or other prefixed path without a drive letter keeps offset 0, so a colon anywhere
        // from index 1 onward counts as a stream.
        var index = pathFullName.IndexOf(':', pathFullNameOffset + 1);

        if (index < 0)
        {
            return false;
        }

        return true;
    }

    /// <summary>
    /// Ensures that <paramref name="pathFullName"/> ends with a single slash character. 
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <returns></returns>
    public static string EnsureSingleSlashAtEnd(this string pathFullName)
    {
        // Any run of trailing separators collapses to one, and an empty string becomes a single
        // separator.
        return pathFullName.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
    }

    /// <summary>
    /// Ensures that <paramref name="pathFullName"/> ends with NO slash character. 
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <returns></returns>
    public static string EnsureNoSlashAtEnd(this string pathFullName)
    {
        return pathFullName.TrimEnd(Path.DirectorySeparatorChar);
    }

    /// <summary>
    /// Ensures that <paramref name="pathFullName"/> starts with a single directory separator character. 
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <returns></returns>
    public static string EnsureSingleSlashAtStart(this string pathFullName)
    {
        if (!pathFullName.StartsWith(Path.DirectorySeparatorChar))
        {
            return Path.DirectorySeparatorChar + pathFullName;
        }

        return pathFullName;
    }

    /// <summary>
    /// Ensures that <paramref name="pathFullName"/> starts with NO slash character. 
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <returns></returns>
    public static string EnsureNoSlashAtStart(this string pathFullName)
    {
        return pathFullName.TrimStart(Path.DirectorySeparatorChar);
    }

    /// <summary>
    /// Ensures that <paramref name="pathFullName"/> does not contain double slashes. 
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <returns></returns>
    public static string EnsureNoDoubleSlashes(this string pathFullName)
    {
        var doubleSlash = $"{Path.DirectorySeparatorChar}{Path.DirectorySeparatorChar}";
        var singleSlash = $"{Path.DirectorySeparatorChar}";

        // A single Replace pass leaves a double slash behind from three or more in a row, e.g.
        // "\\\" becomes "\\"; the loop repeats until none remain. This also collapses the leading
        // "\\" of UNC and extended paths.
        while (pathFullName.Contains(doubleSlash))
        {
            pathFullName = pathFullName.Replace(doubleSlash, singleSlash);
        }
        return pathFullName;
    }

    /// <summary>
    /// Replaces any alt directory character with a directory separator char.
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <returns></returns>
    public static string NormalizePathSeparators(this string pathFullName)
    {
        return pathFullName.Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar);
    }

    /// <summary>
    /// Converts the given path, which might be a simple path, to an extended path.
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <returns></returns>
    [SupportedOSPlatform("windows")]
    public static string MakeExtendedPath(this string pathFullName)
    {
        // Device and kernel prefixes are four characters, the same length as "\\?\", so each is
        // swapped for the extended prefix while the rest of the path is kept.
        if (pathFullName.StartsWith(@"\\.\"))
        {
            return @"\\?\" + pathFullName[4..];
        }
        if (pathFullName.StartsWith(@"\??\"))
        {
            return @"\\?\" + pathFullName[4..];
        }
        if (pathFullName.StartsWith(@"\??\"))
        {
            return @"\\?\" + pathFullName[4..];
        }
        // UNC paths come back unchanged and never receive the "\\?\" prefix.
        if (_uncRegEx.IsMatch(pathFullName))
        {
            return pathFullName;
        }
        // Any remaining path, relative ones included, gets the prefix added in front of it as it
        // stands.
        if (!pathFullName.StartsWith(@"\\?\"))
        {
            return @"\\?\" + pathFullName;
        }
        return pathFullName;
    }

    /// <summary>
    /// Converts the given path, which might be a simple path, an extended path, or a device path to a kernel (NT) path.
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <returns></returns>
    [SupportedOSPlatform("windows")]
    public static string MakeNTPath(this string pathFullName)
    {
        if (pathFullName.StartsWith(@"\??\"))
        {
            return pathFullName;
        }
        if (pathFullName.StartsWith(@"\\.\") || pathFullName.StartsWith(@"\\?\"))
        {
            return @"\??\" + pathFullName[4..];
        }
        // A plain drive or relative path is rejected instead of guessed at.
        throw new ArgumentException("Need extended or device path to convert to kernel path.");
    }

    /// <summary>
    /// Converts the given path, which must be a kernel (NT) path, to a user extended path, e.g. to use with <c>CreateFile</c> or other native Win32 File API.
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <returns></returns>
    /// <exception cref="Exception"></exception>
    [SupportedOSPlatform("windows")]
    public static string MakeUserPathFromKernelPath(this string pathFullName)
    {
        // Only paths that start with a single backslash, such as "\Device\HarddiskVolume1\x", are
        // taken as kernel paths.
        if (pathFullName.StartsWith(@"\\") || pathFullName.StartsWith(@"\??\"))
        {
            throw new Exception($"\"{pathFullName}\" is not a kernel path.");
        }

        // GLOBALROOT makes the kernel object namespace reachable from a user path, e.g.
        // "\Device\HarddiskVolume1" becomes "\\?\GLOBALROOT\Device\HarddiskVolume1".
        return @"\\?\GLOBALROOT" + pathFullName;
    }

    /// <summary>
    /// Converts the given path, which must be an extended- or device path, to a kernel (NT) path.
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <returns></returns>
    /// <exception cref="Exception"></exception>
    [SupportedOSPlatform("windows")]
    public static string MakeKernelPathFromUserPath(this string pathFullName)
    {
        // The path is first brought into extended form, so device input like "\\.\GLOBALROOT\..."
        // passes the prefix check as well.
        var userExtPath = pathFullName.MakeExtendedPath();

        const string globalRoot = @"\\?\GLOBALROOT";

        // This StartsWith is ordinal and case-sensitive, so "globalroot" written in lower case is
        // rejected.
        if (!userExtPath.StartsWith(globalRoot))
        {
            throw new Exception($"Cannot convert kernel path \"{pathFullName}\" to user path. Path does not start with {globalRoot}.");
        }

        return userExtPath[globalRoot.Length..];
    }

    /// <summary>
    /// Converts the given path, which might be a simple path, an extended path, or a kernel (NT) path to a device path.
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <returns></returns>
    [SupportedOSPlatform("windows")]
    public static string MakeDevicePath(this string pathFullName)
    {
        if (pathFullName.StartsWith(@"\\?\"))
        {
            return @"\\.\" + pathFullName[4..];
        }
        if (pathFullName.StartsWith(@"\??\"))
        {
            return @"\\.\" + pathFullName[4..];
        }
        // Plain paths get "\\.\" in front of them, so a UNC path would end up with the device
        // prefix before its own two backslashes.
        if (!pathFullName.StartsWith(@"\\.\"))
        {
            return @"\\.\" + pathFullName;
        }
        return pathFullName;
    }

    /// <summary>
    /// Returns a simple extended path without the long path prefix. 
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <param name="slashAtStart"></param>
    /// <returns></returns>
    public static string MakeSimplePath(this string pathFullName, bool slashAtStart)
    {
        // A null or empty path maps to the root separator.
        if (string.IsNullOrEmpty(pathFullName))
        {
            return Path.DirectorySeparatorChar.ToString();
        }
        if (OperatingSystem.IsWindows() && (pathFullName.StartsWith(@"\\?\") || pathFullName.StartsWith(@"\\.\") || pathFullName.StartsWith(@"\??\")))
        {
            // Cutting three characters keeps the prefix's last backslash as the leading slash.
            if (slashAtStart)
            {
                // Remove prefix but keep leading slash, e.g. convert "\\?\C:\" to "\C:\"
                return pathFullName[3..];
            }

            // Remove whole prefix, e.g. convert "\\?\C:\" to "C:\"
            return pathFullName[4..];
        }

        if (slashAtStart)
        {
            return pathFullName.EnsureSingleSlashAtStart();
        }

        return pathFullName;
    }

    /// <summary>
    /// Determines if given path is a root directory.
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <returns></returns>
    public static bool IsRootDirectory(this string pathFullName)
    {
        // On Windows a prefixed or bare single component such as "C:", "C:\" or "\\?\C:\" counts
        // as root.
        if (OperatingSystem.IsWindows())
        {
            // The regex makes the trailing backslash optional and allows a single leading "\"
            // before a non-slash component, so "\foo" also matches.
            return pathFullName == "\\" || _rootRegEx.IsMatch(pathFullName);
        }
        else
        {
            return pathFullName == System.IO.Path.DirectorySeparatorChar.ToString();
        }
    }

    /// <summary>
    /// Returns the path of the parent directory of given directory path.
    /// </summary>
    /// <param name="pathFullName"></param>
    public static string? GetParentPathFullName(this string pathFullName)
    {
        if (IsRootDirectory(pathFullName))
        {
            return null; // no parent for root path
        }

        // A trailing separator is ignored, so the parent of "C:\a\b\" is "C:\a\".
        var index = pathFullName.EnsureNoSlashAtEnd().LastIndexOf(Path.DirectorySeparatorChar);
        if (index < 0)
        {
            return null;
        }

        // The index was found in the trimmed string, but the slice is taken from the original; the
        // result always ends in one separator.
        return pathFullName[..index].EnsureSingleSlashAtEnd();
    }

    /// <summary>
    /// Returns the path without the drive letter (Windows) or root directory (non-Windows).
    /// </summary>
    /// <param name="pathFullName"></param>
    public static string? StripRoot(this string pathFullName)
    {
        if (IsRootDirectory(pathFullName))
        {
            return null; // no subpath for root path
        }

        var isExt = false;
        var isDev = false;
        if (OperatingSystem.IsWindows())
        {
            // The prefix is removed first so the first separator found belongs to the drive
            // component and not to the prefix.
            if (pathFullName.StartsWith(@"\\?\"))
            {
                isExt = true;
                pathFullName = pathFullName.MakeSimplePath(false);
            }
            if (pathFullName.StartsWith(@"\\.\"))
            {
                isDev = true;
                pathFullName = pathFullName.MakeSimplePath(false);
            }
        }

        // On Windows a separator at the start is removed so the first component is the drive;
        // elsewhere the leading separator itself is the root.
        if (OperatingSystem.IsWindows())
        {
            pathFullName = pathFullName.EnsureNoSlashAtStart();
        }
        var index = pathFullName.IndexOf(Path.DirectorySeparatorChar);
        if (index < 0)
        {
            return null;
        }

        // Everything after the first component is kept, e.g. "C:\a\b" becomes "a\b".
        pathFullName = pathFullName[(index + 1)..];

        // Restore ext/dev path prefix if required
        if (OperatingSystem.IsWindows())
        {
            if (isExt)
            {
                // The prefix comes back on the remaining subpath, without the drive part, e.g.
                // "\\?\C:\a" gives "\\?\a".
                return pathFullName.MakeExtendedPath();
            }
            else if (isDev)
            {
                return pathFullName.MakeDevicePath();
            }
            else
            {
                return pathFullName;
            }
        }
        else
        {
            return pathFullName;
        }
    }

    /// <summary>
    /// Returns the path without volume part (drive letter, volume index, volume GUID, etc.).
    /// </summary>
    /// <param name="pathFullName"></param>
    [SupportedOSPlatform("windows")]
    public static string? StripVolume(this string pathFullName)
    {
        if (pathFullName is null)
        {
            return null;
        }
        // The regex is anchored at the start, so at most one volume part is removed and the rest
        // of the path stays intact.
        return _volumePathRegex.Replace(pathFullName, "") ?? "";
    }

    public static string? GetFileName(this string pathFullName)
    {
        // A name with no separator at all returns null rather than the name itself.
        var lastSlashIndex = pathFullName.EnsureNoSlashAtEnd().LastIndexOf(Path.DirectorySeparatorChar);
        if (lastSlashIndex < 0)
        {
            return null;
        }
        // A trailing separator is dropped, so "C:\a\dir\" gives "dir".
        return pathFullName[(lastSlashIndex + 1)..].EnsureNoSlashAtEnd();
    }

    /// <summary>
    /// Makes the given file name unique in case it already exists in the provided list. 
    /// </summary>
    /// <param name="fileName"></param>
    /// <param name="existingFileNames"></param>
    /// <returns></returns>
    public static string MakeUniqueFileName(this string fileName, IEnumerable<string> existingFileNames)
    {
        var counter = 1;
        var newFileName = fileName;
        // The comparison ignores case, and each candidate is built from the original name, so it
        // reads "x (1)", "x (2)" and never "x (1) (1)". The list is enumerated again on every try.
        while (existingFileNames.Contains(newFileName, StringComparer.OrdinalIgnoreCase))
        {
            newFileName = fileName + " (" + counter + ")";
            counter++;
        }
        return newFileName;
    }

    /// <summary>
    /// Removes <paramref name="prefix"/> from the start of <paramref name="text"/> if <paramref name="text"/> starts with <paramref name="prefix"/>.
    /// </summary>
    /// <param name="text"></param>
    /// <param name="prefix"></param>
    /// <param name="stringComparison"></param>
    /// <returns>The new string with <paramref name="prefix"/> removed from start.</returns>
    public static string? StripStart(this string text, string prefix, StringComparison stringComparison = StringComparison.OrdinalIgnoreCase)
    {
        if (text is not null)
        {
            if (text.StartsWith(prefix, stringComparison))
            {
                return text[prefix.Length..];
            }
        }
        return text;
    }

    /// <summary>
    /// Extracts the pool part component (including prefix) from given path.
    /// </summary>
    /// <param name="path"></param>
    /// <returns></returns>
    public static string GetPoolPartComponent(this string path)
    {
        var result = _poolPartComponentRegEx.Match(path);
        if (!result.Success)
        {
            throw new ArgumentException("Not a pool part path.");
        }
        // The first capture of the match is the whole match, which is the first occurrence in the
        // path.
        return result.Captures.Cast<Capture>().First().Value;
    }

    /// <summary>
    /// Extracts the pool part UID (without prefix) from given path.
    /// </summary>
    /// <param name="path"></param>
    /// <returns></returns>
    public static string GetPoolPartUid(this string path)
    {
        var result = _poolPartUidRegEx.Match(path);
        if (!result.Success)
        {
            throw new ArgumentException("Not a pool part path.");
        }
        return result.Captures.Cast<Capture>().First().Value;
    }

    /// <summary>
    /// Returns the first two chars of <paramref name="pathFullName"/> if they form a drive letter.
    /// </summary>
    /// <param name="pathFullName"></param>
    /// <returns></returns>
    [SupportedOSPlatform("windows")]
    public static string? GetDrive(this string pathFullName)
    {
        var result = _driveRegEx.Match(pathFullName);
        if (result.Success)
        {
            // Group 1 holds only the drive letter, so a prefixed input returns just "C:".
            return result.Groups[1].Value;
        }
        return null;
    }

    /// <summary>
    /// Traverses the collection in columns.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    /// <param name="source"></param>
    /// <returns></returns>
    public static IEnumerable<IEnumerable<T>> Transpose<T>(this IEnumerable<IEnumerable<T>> source)
    {
        var enumerators = source.Select(e => e.GetEnumerator()).ToArray();
        try
        {
            // All() stops at the first enumerator that runs out, so rows stop at the shortest
            // sequence. An empty source yields rows forever, because All on an empty array is
            // true.
            while (enumerators.All(e => e.MoveNext()))
            {
                yield return enumerators.Select(e => e.Current).ToArray();
            }
        }
        finally
        {
            // Every enumerator is disposed, even if the caller stops enumerating early.
            Array.ForEach(enumerators, e => e.Dispose());
        }
    }

    /// <summary>
    /// Returns the common topmost prefix of all strings in given collection.
    /// </summary>
    /// <param name="sources"></param>
    /// <param name="caseInsensitive"></param>
    /// <returns></returns>
    public static string? FindCommonPrefix(this IEnumerable<string> sources, bool caseInsensitive = true)
    {
        if (!sources.Any())
        {
            return null;
        }
        var chars = sources.AsEnumerable()
                           .Transpose();
        // Count() enumerates the whole transpose once, and the loop below enumerates it again.
        var result = new StringBuilder(chars.Count());
        foreach (var c in chars)
        {
            // A column is common only when all strings have an equal character there, compared in
            // upper case when caseInsensitive is set.
            if (c.Distinct(new StrictKeyEqualityComparer<char, char>(c => caseInsensitive ? char.ToUpperInvariant(c) : c)).Count() == 1)
                result.Append(c.First());
            else
                break;
        }
        return result.ToString();
    }

    /// <summary>
    /// Finds the common base (directory) path for a collection of paths.
    /// </summary>
    /// <param name="paths"></param>
    /// <param name="caseInsensitive"></param>
    /// <returns></returns>
    public static string? FindCommonPathPrefix(this IEnumerable<string?>? paths, bool caseInsensitive = true)
    {
        if (paths == null || !paths.Any())
        {
            return null;
        }

        var commonPathPrefix = Path.DirectorySeparatorChar.ToString();
        // Empty components are removed, so leading, doubled and trailing separators are ignored.
        // The result always starts with a single separator, which drops any drive or UNC prefix
        // form.
        var pathComponents = paths.Select(p => p.Split(Path.DirectorySeparatorChar, StringSplitOptions.RemoveEmptyEntries));

        var commonLen = 0;
        foreach (var component in pathComponents.First())
        {
            // ElementAt and Count run again on every split for each component, and the Select is
            // re-run on every enumeration.
            if (pathComponents.Skip(1)
                              .All(pc => pc.Count() >= commonLen + 1 && string.Equals(pc.ElementAt(commonLen), component, caseInsensitive ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal)))
            {
                commonPathPrefix += component + Path.DirectorySeparatorChar;
            }
            else
            {
                break;
            }
            commonLen++;
        }

        // When nothing is shared the result is an empty string, because the lone separator gets
        // trimmed.
        return commonPathPrefix.EnsureNoSlashAtEnd();
    }

    /// <summary>
    /// Removes given number of components form the start of <paramref name="path"/> and returns the remaining components.
    /// </summary>
    /// <param name="path"></param>
    /// <param name="numberOfComponentsToStrip"></param>
    /// <returns></returns>
    /// <exception cref="ArgumentException"></exception>
    /// <exception cref="Exception"></exception>
    public static string StripBasePathComponents(this string path, int numberOfComponentsToStrip)
    {
        if (path is null || path.Length <= 1)
        {
            throw new ArgumentException(nameof(path));
        }

        var idx = 0;
        for (var i = 0; i < numberOfComponentsToStrip; i++)
        {
            // The search starts at index 1, so a leading separator at index 0 does not count as a
            // component boundary. For "\a\b\c" with a count of 1, idx becomes 2 and "\b\c" is
            // returned.
            idx = path.IndexOf(Path.DirectorySeparatorChar, idx + 1);
            if (idx < 0)
            {
                throw new Exception("Not enough components in path.");
            }
        }
        // At least one character must remain after the last stripped separator, so "\a\" with a
        // count of 1 fails.
        if (idx == path.Length - 1)
        {
            throw new Exception("Not enough components in path.");
        }
        // The remaining path keeps its leading separator.
        return path[idx..];
    }

    /// <summary>
    /// Returns given number of components from the start of <paramref name="path"/>.
    /// </summary>
    /// <param name="path"></param>
    /// <param name="numberOfComponentsToReturn"></param>
    /// <returns></returns>
    /// <exception cref="ArgumentException"></exception>
    /// <exception cref="Exception"></exception>
    public static string GetBasePathComponents(this string path, int numberOfComponentsToReturn)
    {
        if (path is null || path.Length <= 1)
        {
            throw new ArgumentException(nameof(path));
        }

        var idx = 0;
        for (var i = 0; i < numberOfComponentsToReturn; i++)
        {
            idx = path.IndexOf(Path.DirectorySeparatorChar, idx + 1);
            if (idx < 0)
            {
                throw new Exception("Not enough components in path.");
            }
        }
        // A count of 0 leaves idx at 0 and returns an empty string. For "\a\b\c" with a count of 2
        // the result is "\a\b".
        return path[..idx];
    }

    /// <summary>
    /// Returns base path and subpath from <paramref name="path"/> split at specified number of components in base path.
    /// </summary>
    /// <param name="path"></param>
    /// <param name="numberOfComponentsInBasePath"></param>
    /// <param name="basePath"></param>
    /// <param name="subPath"></param>
    /// <exception cref="ArgumentException"></exception>
    /// <exception cref="Exception"></exception>
    public static void SplitPathByComponents(this string path, int numberOfComponentsInBasePath, out string basePath, out string subPath)
    {
        if (path is null || path.Length <= 1)
        {
            throw new ArgumentException(nameof(path));
        }

        var idx = 0;
        for (var i = 0; i < numberOfComponentsInBasePath; i++)
        {
            idx = path.IndexOf(Path.DirectorySeparatorChar, idx + 1);
            if (idx < 0)
            {
                throw new Exception("Not enough components in path.");
            }
        }
        basePath = path[..idx];
        // Base and subpath share the separator at idx, and the subpath gets it; joining the two
        // gives back the input.
        subPath = path[idx..];
    }

    /// <summary>
    /// Returns base path and subpath from <paramref name="path"/> split at specified number of components in base path.
    /// </summary>
    /// <param name="path"></param>
    /// <param name="numberOfComponentsInBasePath"></param>
    /// <param name="basePath"></param>
    /// <param name="subPath"></param>
    /// <returns></returns>
    public static bool TrySplitPathByComponents(this string path, int numberOfComponentsInBasePath, out string? basePath, out string? subPath)
    {
        if (path is null || path.Length <= 1)
        {
            basePath = null;
            subPath = null;
            return false;
        }

        var idx = 0;
        for (var i = 0; i < numberOfComponentsInBasePath; i++)
        {
            // This check stops when the last separator is the final character, but unlike
            // StripBasePathComponents a trailing separator can still end the loop and leave "\" as
            // the subpath.
            if (idx + 1 == path.Length)
            {
                basePath = null;
                subPath = null;
                return false;
            }
            idx = path.IndexOf(Path.DirectorySeparatorChar, idx + 1);
            if (idx < 0)
            {
                basePath = null;
                subPath = null;
                return false;
            }
        }
        basePath = path[..idx];
        subPath = path[idx..];
        return true;
    }
}
