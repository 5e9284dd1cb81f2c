/*
 * Cloud-synchronized holder for raw SMART-related byte buffers: attribute and threshold tables, a
 * summary error log, several device statistics log pages and SCT status and temperature history.
 * It also keeps a failure-prediction flag, an optional reason code and a capture time. Every
 * setter takes WriteLock only to compare and assign, then calls OnChanged after leaving the lock,
 * so assigning an unchanged value raises nothing. Clear resets part of this state in one pass.
 */
using BelviRo.Info;
using TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;

namespace TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth
{

	[CloudChildSynchronizationRule(typeof(SmartMeaningsInfo))]
	public class SmartHealthInfo : CloudStorableParentInfo
	{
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

		/// <summary>
		/// Available only once a capture time is set and both the attributes and thresholds buffers
		/// are present; the other buffers may still be null.
		/// </summary>
		public bool IsAvailable => UpdatedAtUtc.HasValue && AttributesData != null && ThresholdsData != null;

		bool _predictFailure;
		public bool PredictFailure
		{
			get => _predictFailure;
			set
			{
				lock (WriteLock)
				{
					if (_predictFailure == value)
						return;

					_predictFailure = value;
				}

				OnChanged();
			}
		}

		/// <summary>
		/// Nullable, so a missing code can be told apart from zero; Clear sets it to 0, not null.
		/// </summary>
		uint? _failureReasonCode;
		public uint? FailureReasonCode
		{
			get => _failureReasonCode;
			set
			{
				lock (WriteLock)
				{
					if (_failureReasonCode == value)
						return;

					_failureReasonCode = value;
				}

				OnChanged();
			}
		}

		byte[] _attributesData;
		public byte[] AttributesData
		{
			get => _attributesData;
			set
			{
				lock (WriteLock)
				{
					// Arrays compare by reference, so assigning a new array with the same bytes
					// still raises OnChanged, while reassigning the same instance after editing it
					// in place does not.
					if (_attributesData == value)
						return;

					_attributesData = value;
				}

				OnChanged();
			}
		}

		byte[] _thresholdsData;
		public byte[] ThresholdsData
		{
			get => _thresholdsData;
			set
			{
				lock (WriteLock)
				{
					if (_thresholdsData == value)
						return;

					_thresholdsData = value;
				}

				OnChanged();
			}
		}

		byte[] _summaryErrorLogData;
		public byte[] SummaryErrorLogData
		{
			get => _summaryErrorLogData;
			set
			{
				lock (WriteLock)
				{
					if (_summaryErrorLogData == value)
						return;

					_summaryErrorLogData = value;
				}

				OnChanged();
			}
		}

		/// <summary>
		/// One buffer per device statistics log page; none of these is reset by Clear.
		/// </summary>
		byte[] _deviceStatisticsLogGeneralData;
		public byte[] DeviceStatisticsLogGeneralData
		{
			get => _deviceStatisticsLogGeneralData;
			set
			{
				lock (WriteLock)
				{
					if (_deviceStatisticsLogGeneralData == value)
						return;

					_deviceStatisticsLogGeneralData = value;
				}

				OnChanged();
			}
		}

		byte[] _deviceStatisticsLogFreeFallData;
		public byte[] DeviceStatisticsLogFreeFallData
		{
			get => _deviceStatisticsLogFreeFallData;
			set
			{
				lock (WriteLock)
				{
					if (_deviceStatisticsLogFreeFallData == value)
						return;

					_deviceStatisticsLogFreeFallData = value;
				}

				OnChanged();
			}
		}

		byte[] _deviceStatisticsLogRotatingMediaData;
		public byte[] DeviceStatisticsLogRotatingMediaData
		{
			get => _deviceStatisticsLogRotatingMediaData;
			set
			{
				lock (WriteLock)
				{
					if (_deviceStatisticsLogRotatingMediaData == value)
						return;

					_deviceStatisticsLogRotatingMediaData = value;
				}

				OnChanged();
			}
		}

		byte[] _deviceStatisticsLogGeneralErrorsData;
		public byte[] DeviceStatisticsLogGeneralErrorsData
		{
			get => _deviceStatisticsLogGeneralErrorsData;
			set
			{
				lock (WriteLock)
				{
					if (_deviceStatisticsLogGeneralErrorsData == value)
						return;

					_deviceStatisticsLogGeneralErrorsData = value;
				}

				OnChanged();
			}
		}

		byte[] _deviceStatisticsLogTemperatureData;
		public byte[] DeviceStatisticsLogTemperatureData
		{
			get => _deviceStatisticsLogTemperatureData;
			set
			{
				lock (WriteLock)
				{
					if (_deviceStatisticsLogTemperatureData == value)
						return;

					_deviceStatisticsLogTemperatureData = value;
				}

				OnChanged();
			}
		}

		byte[] _deviceStatisticsLogTransportData;
		public byte[] DeviceStatisticsLogTransportData
		{
			get => _deviceStatisticsLogTransportData;
			set
			{
				lock (WriteLock)
				{
					if (_deviceStatisticsLogTransportData == value)
						return;

					_deviceStatisticsLogTransportData = value;
				}

				OnChanged();
			}
		}

		byte[] _deviceStatisticsLogSolidStateDeviceData;
		public byte[] DeviceStatisticsLogSolidStateDeviceData
		{
			get => _deviceStatisticsLogSolidStateDeviceData;
			set
			{
				lock (WriteLock)
				{
					if (_deviceStatisticsLogSolidStateDeviceData == value)
						return;

					_deviceStatisticsLogSolidStateDeviceData = value;
				}

				OnChanged();
			}
		}

		byte[] _sctStatusData;
		public byte[] SctStatusData
		{
			get => _sctStatusData;
			set
			{
				lock (WriteLock)
				{
					if (_sctStatusData == value)
						return;

					_sctStatusData = value;
				}

				OnChanged();
			}
		}


		byte[] _sctTemperatureHistoryData;
		public byte[] SctTemperatureHistoryData
		{
			get => _sctTemperatureHistoryData;
			set
			{
				lock (WriteLock)
				{
					if (_sctTemperatureHistoryData == value)
						return;

					_sctTemperatureHistoryData = value;
				}

				OnChanged();
			}
		}

		/// <summary>
		/// Each assignment goes through its setter, so every field that actually changes raises its
		/// own OnChanged rather than one notification for the whole reset. Afterwards IsAvailable
		/// is false, because AttributesData, ThresholdsData and UpdatedAtUtc are all null. The
		/// device statistics log buffers keep their values.
		/// </summary>
		public void Clear()
		{
			PredictFailure = false;
			// Reset to 0 rather than null, so HasValue stays true after Clear.
			FailureReasonCode = 0;
			AttributesData = null;
			ThresholdsData = null;
			SummaryErrorLogData = null;
			SctStatusData = null;
			SctTemperatureHistoryData = null;
			UpdatedAtUtc = null;
		}

		/// <summary>
		/// Being required and init-only, the key must be supplied when the object is created and
		/// cannot change afterwards; PersistentKey returns it.
		/// </summary>
		public required string PersistentKeyValue { get; init; }
		protected override string PersistentKey => PersistentKeyValue;
	}
}
