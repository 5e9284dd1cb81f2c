/*
 * Holds a raw NVMe health log buffer and its capture time, and derives the parsed log and a
 * Celsius composite temperature from that buffer on each read. Setters compare and assign under
 * WriteLock and call OnChanged outside the lock only on change.
 */
using CyriLio.Info.Nvme;
using BelviRo.Info;
using TemperatureInfo = BelviRo.Info.TemperatureInfo;

namespace TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth
{
	public class NvmeHealthInfo : StorableParentInfo
	{
		byte[] _data;
		public byte[] Data
		{
			get => _data;
			set
			{
				lock (WriteLock)
				{
					if (_data == value)
						return;

					_data = value;
				}

				OnChanged();
			}
		}

		/// <summary>
		/// A new LogHealthInfo is built on every access; it is null for a missing buffer or one
		/// shorter than MinimumDataSize.
		/// </summary>
		public LogHealthInfo HealthInfo => Data == null || Data.Length < LogHealthInfo.MinimumDataSize ? null : new LogHealthInfo(Data);

		DateTime? _updatedAtUtc;
		public DateTime? UpdatedAtUtc
		{
			get => _updatedAtUtc;
			set
			{
				lock (WriteLock)
				{
					if (_updatedAtUtc == value)
						return;

					_updatedAtUtc = value;
				}

				OnChanged();
			}
		}

		public bool IsAvailable => UpdatedAtUtc.HasValue;

		public double? TemperatureC
		{
			get
			{
				LogHealthInfo info = HealthInfo;
				if (info is null)
					return null;

				ushort rawKelvin = info.CompositeTemperature;
				// A composite reading of zero is reported as null rather than converted.
				if (rawKelvin <= 0)
					return null;

				TemperatureInfo temperature = new TemperatureInfo(rawKelvin, TemperatureInfo.TemperatureTypes.Kelvin);
				return temperature.ValueCelsius;
			}
		}

		public required string PersistentKeyValue { get; init; }

		protected override string PersistentKey => PersistentKeyValue;
	}
}
