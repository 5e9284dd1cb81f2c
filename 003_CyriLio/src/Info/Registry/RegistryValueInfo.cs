/*
 * Turns one raw registry value, given as its type, a pointer to its bytes and their byte length,
 * into display text in Value, picking the decoding by type. Only the multi-string case also fills
 * Values with the separate strings, so Values stays null for every other type. Lengths are cast
 * with checked, so a length above int.MaxValue throws OverflowException.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Versioning;
using Microsoft.VisualBasic.CompilerServices;
using CyriLio.Util.Memory;
using BelviRo;

namespace CyriLio.Info.Registry
{

#pragma warning disable IDE0055
	[SupportedOSPlatform( "windows" )]
	public class RegistryValueInfo
	{
		private WinNt.REG    RegistryTypeValue;
		private string       ValueValue;
		private List<string> ValuesValue;
		public WinNt.REG RegistryType => RegistryTypeValue;
		public string    Value        => ValueValue;
		public List<string> Values       => ValuesValue;

		public RegistryValueInfo( WinNt.REG TheType,
		                          IntPtr    TheData,
		                          uint      TheLength )
		{
			RegistryTypeValue = TheType;
			// All pointer reads in the switch run inside this scope, which is disposed as soon as
			// the switch finishes.
			using ( Ptr.SwapWordBytesScope.Create( false ) )
			{
				switch ( TheType )
				{
					case WinNt.REG.DWORD:
						ValueValue = Conversions.ToString( Ptr.GetUIntegerAt( TheData, 0 ) );
						break;

					case WinNt.REG.DWORD_BIG_ENDIAN:
						// Reversing the bytes lets BitConverter read them on a little-endian host:
						// stored bytes 00 00 01 00 become 00 01 00 00, which reads as 256.
						byte[] bigEndianBytes = Ptr.GetBytes( TheData, 0, checked( ( int )TheLength ) );
						Array.Reverse( bigEndianBytes );
						ValueValue = Conversions.ToString( BitConverter.ToUInt32( bigEndianBytes, 0 ) );
						break;

					case WinNt.REG.SZ:
					case WinNt.REG.EXPAND_SZ:
						ValueValue = Ptr.GetWCharStringAt( TheData, 0, checked( ( int )TheLength ) );
						break;

					case WinNt.REG.MULTI_SZ:
						// The strings are joined for Value, so ["a", "b"] gives "a, b", while
						// Values keeps the list itself.
						ValueValue = string.Join( ", ", ValuesValue = Ptr.GetWCharStringsAt( TheData, 0, checked( ( int )TheLength ) ) );
						break;

					case WinNt.REG.QWORD:
						ValueValue = Conversions.ToString( Ptr.GetULongAt( TheData, 0 ) );
						break;

					default:
						// Any other type, binary data included, is shown as hex text after a "0x"
						// prefix.
						byte[] rawBytes = Ptr.GetBytes( TheData, 0, checked( ( int )TheLength ) );
						ValueValue = "0x" + Str.HexFromBytes( rawBytes, 0, 0 );
						break;
				}
			}
		}
	}
#pragma warning restore IDE0055
}
