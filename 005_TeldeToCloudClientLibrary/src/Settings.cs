/*
 * Holds library-wide defaults for HTTP, for the store synchronization lock time and for data
 * protection. The encryption mode is read from the TELDETO_CLOUD_DATA_PROTECTION_ENCRYPTION
 * environment variable each time it is accessed.
 */
using System;
using System.Text.Json;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using Microsoft.AspNetCore.DataProtection;

namespace TeldeTo.Cloud.ClientLibrary
{
	static class Settings
	{
		public static int Http_ConnectionTimeoutMS { get; set; } = 60000;
		public static string Http_UserAgent { get; set; } = "{0}/{1} {2}";
		public static bool Http_UseCompression { get; set; } = true;
		public static bool Http_Legacy10 { get; set; } = false;
		public static TimeSpan StoreSynchronizationService_InitialSynchronizationMaxLockTime { get; set; } = TimeSpan.Parse("00:00:15");

		public static DataProtectionEncryptionTypes DataProtection_Encryption
		{
			get
			{
				// An unset or unrecognized value yields Auto. TryParse here is case-sensitive and
				// also accepts numeric strings, such as "2" for Certificate.
				if (!Enum.TryParse<DataProtectionEncryptionTypes>(Environment.GetEnvironmentVariable("TELDETO_CLOUD_DATA_PROTECTION_ENCRYPTION"), out var type))
					return DataProtectionEncryptionTypes.Auto;
				return type;
			}
		}

		public enum DataProtectionEncryptionTypes
		{
			Auto = 0,
			None = 1,
			Certificate = 2,
		}
	}
}
