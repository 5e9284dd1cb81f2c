using System;

namespace TeldeTo.Cloud.ClientLibrary.Service.DeviceIds;

/// <summary>
/// A physical or removable device info.
/// Holds information about the device that is used for partition matching.
/// </summary>
public interface IDeviceInfo
{
	/// <summary>
	/// Physical device's disk size in bytes.
	/// </summary>
	ulong Size { get; init; }

	/// <summary>
	/// Physical device's model as returned by the device.
	/// </summary>
	string Model { get; init; }

	/// <summary>
	/// Physical device's serial number confidence level.
	/// </summary>
	SerialNumberConfidenceLevels SerialNumberConfidence { get; init; }
	
	/// <summary>
	/// Confidence levels for identifying the serial number.
	/// </summary>
	public enum SerialNumberConfidenceLevels
	{
		/// <summary>
		/// Low confidence (best-effort).
		/// </summary>
		Low,

		/// <summary>
		/// High confidence, this returns actual serial number reported by the hardware.
		/// </summary>
		High,
	}

	/// <summary>
	/// Physical device's serial number.
	/// </summary>
	string SerialNumber { get; init; }

	/// <summary>
	/// Signature uniqueness level.
	/// </summary>
	SignatureUniquenessLevels SignatureUniqueness { get; init; }

	/// <summary>
	/// Uniqueness levels for identifying the physical device signature.
	/// </summary>
	public enum SignatureUniquenessLevels
	{
		/// <summary>
		/// Unknown signature uniqueness level.
		/// </summary>
		Unknown = 0,

		/// <summary>
		/// Pseudo unique identifier, except in cases of virtualized hardware or tiered disks.
		/// </summary>
		PseudoUnique,

		/// <summary>
		/// Globally unique identifier.
		/// </summary>
		GloballyUnique,
	}

	/// <summary>
	/// Unique signature identifier.
	/// </summary>
	string Signature { get; init; }

	/// <summary>
	/// Gets the file system signatures.
	/// </summary>
	FileSystemSignature[] FileSystemSignatures { get; init; }

	/// <summary>
	/// File system signature.
	/// </summary>
	public record FileSystemSignature
		(SignatureUniquenessLevels SignatureUniqueness, string Signature);

	/// <summary>
	/// Device key.
	/// </summary>
	public Guid DeviceKey { get; init; }
}
