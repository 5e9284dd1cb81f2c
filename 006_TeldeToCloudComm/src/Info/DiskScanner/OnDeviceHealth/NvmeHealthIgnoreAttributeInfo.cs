/*
 * Persisted record of one attribute key with an optional big-integer value; each setter compares
 * and assigns under WriteLock and calls OnChanged after releasing it, only when the value differs.
 */
using System.Numerics;
using BelviRo.Info;

namespace TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth
{
	public class NvmeHealthIgnoreAttributeInfo : StorableInfo
	{
		string _attributeKey;
		public string AttributeKey
		{
			get => _attributeKey;
			set
			{
				lock (WriteLock)
				{
					if (_attributeKey == value)
						return;

					_attributeKey = value;
				}

				OnChanged();
			}
		}

		BigInteger? _attributeValue;
		public BigInteger? AttributeValue
		{
			get => _attributeValue;
			set
			{
				lock (WriteLock)
				{
					if (_attributeValue == value)
						return;

					_attributeValue = value;
				}

				OnChanged();
			}
		}
	}
}
