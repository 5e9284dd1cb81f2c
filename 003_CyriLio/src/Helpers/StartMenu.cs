using System.Runtime.Versioning;
using CyriLio.Com;
using IWshShell = IWshRuntimeLibrary.IWshShell;
using IWshShortcut = IWshRuntimeLibrary.IWshShortcut;
using Serilog;

namespace CyriLio.Helpers;

/// <summary>
/// Provides helper methods for creating and managing shortcuts in the Start Menu.
/// </summary>
[SupportedOSPlatform("windows")]
public static class StartMenu
{
	private static ILogger _logger = Log.ForContext(typeof(StartMenu));

	/// <summary>
	/// Gets the full file path for a shortcut in the Start Menu programs folder.
	/// </summary>
	/// <param name="shortcutName">The name of the shortcut, including folder path if needed.</param>
	/// <param name="simpleShortcutName">The name of the shortcut without any folder path.</param>
	/// <returns>The full file path to the shortcut.</returns>
	public static string GetShortcutPath(string shortcutName, out string simpleShortcutName)
	{
		// The path is based on the common Start Menu, so shortcuts here are visible to all users.
		// Writing to it needs administrator rights.
		string commonStartMenu = Environment.GetFolderPath(Environment.SpecialFolder.CommonStartMenu);
		string programsFolderPath = Path.Combine(commonStartMenu, "Programs");
		if (!Directory.Exists(programsFolderPath))
		{
			throw new DirectoryNotFoundException("Start Menu Programs directory not found.");
		}
		// Forward slashes are accepted as folder separators. For example, "Tools/App" becomes the
		// subfolder "Tools" and the shortcut "App".
		string normalizedShortcutName = shortcutName.Replace('/', Path.DirectorySeparatorChar);
		string? folderPath = Path.GetDirectoryName(normalizedShortcutName);
		simpleShortcutName = Path.GetFileName(normalizedShortcutName);
		// A name that ends in a separator, such as "Tools/", has no file part and is rejected.
		if (string.IsNullOrEmpty(simpleShortcutName))
		{
			throw new ArgumentException("Shortcut name cannot be empty.");
		}
		string fullFolderPath = programsFolderPath;
		if (!string.IsNullOrEmpty(folderPath))
		{
			fullFolderPath = Path.Combine(programsFolderPath, folderPath);
		}
		// The ".lnk" extension is always appended, so the name passed in should not already
		// include it.
		return Path.Combine(fullFolderPath, simpleShortcutName + ".lnk");
	}

	/// <summary>
	/// Creates a new shortcut in the Start Menu for the specified executable file.
	/// </summary>
	/// <param name="exePath">The full or relative path to the executable file.</param>
	/// <param name="shortcutName">The name to be used for the shortcut file.</param>
	/// <param name="description">Optional description for the shortcut.</param>
	public static void CreateShortcut(string exePath, string shortcutName, string? description = null)
	{
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("Shortcut creation is only supported on Windows.");
		}

		string shortcutPath = GetShortcutPath(shortcutName, out string simpleShortcutName);
		// Missing subfolders are created only when a shortcut is being created.
		string? fullFolderPath = Path.GetDirectoryName(shortcutPath);
		if (!string.IsNullOrEmpty(fullFolderPath) && !Directory.Exists(fullFolderPath))
		{
			Directory.CreateDirectory(fullFolderPath);
			_logger.Information("Created subfolder(s) '{fullFolderPath}' in Start Menu.", fullFolderPath);
		}
		// The WSH COM objects are created and used on an STA thread through Sta.Run.
		Sta.Run(() =>
		{
			IWshShell shell = WshShell.Create();
			IWshShortcut shortcut = shell.CreateShortcut(shortcutPath);
			shortcut.TargetPath = exePath;
			// The working directory is set to the executable's folder. A path with no directory
			// part throws inside the STA callback.
			shortcut.WorkingDirectory = Path.GetDirectoryName(exePath) ?? throw new InvalidOperationException("Failed to get working directory for shortcut.");
			shortcut.Description = description ?? $"Shortcut to {simpleShortcutName}";
			shortcut.IconLocation = exePath;
			// Save writes the .lnk file to shortcutPath and overwrites any existing shortcut with
			// the same name.
			shortcut.Save();
		});
		_logger.Information("Shortcut '{simpleShortcutName}' created successfully in the Start Menu for all users to '{exePath}'.", simpleShortcutName, exePath);
	}

	/// <summary>
	/// Deletes a shortcut from the Start Menu.
	/// </summary>
	/// <param name="shortcutName">The name of the shortcut to delete, including folder path if needed.</param>
	/// <returns>True if the shortcut was deleted successfully, false if it was not found.</returns>
	public static bool DeleteShortcut(string shortcutName)
	{
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("Shortcut deletion is only supported on Windows.");
		}

		string shortcutPath = GetShortcutPath(shortcutName, out _);
		if (File.Exists(shortcutPath))
		{
			File.Delete(shortcutPath);
			_logger.Information("Shortcut '{shortcutName}' deleted successfully from the Start Menu.", shortcutName);
			return true;
		}
		else
		{
			_logger.Information("Shortcut '{shortcutName}' not found in the Start Menu.", shortcutName);
			return false;
		}
	}

	/// <summary>
	/// Gets the target path of a shortcut from the Windows Start Menu.
	/// </summary>
	/// <param name="shortcutName">The name of the shortcut to find.</param>
	/// <returns>The target path of the shortcut, or null if not found.</returns>
	public static string? GetShortcutTargetPath(string shortcutName)
	{
		if (!OperatingSystem.IsWindows())
		{
			throw new PlatformNotSupportedException("Shortcut handling is only supported on Windows.");
		}

		string shortcutPath = GetShortcutPath(shortcutName, out _);
		if (!File.Exists(shortcutPath))
			return null;

		// CreateShortcut on an existing path loads that file, which lets the stored target be read
		// back without changing anything.
		string targetPath = Sta.Run(() =>
		{
			IWshShell shell = WshShell.Create();
			IWshShortcut shortcut = shell.CreateShortcut(shortcutPath);
			return shortcut.TargetPath;
		});
		_logger.Information($"Shortcut target path for '{shortcutPath}' is '{targetPath}'.");
		return targetPath;
	}
}
