using System;
using System.Collections;
using System.Linq;
using System.Numerics;
using System.Text;
using System.Diagnostics.CodeAnalysis;

namespace CyriLio.Info.Nvme
{
	/// <summary>
	/// Base class for ID-Ctrl(NVMe-ness), NameSpace, and SMART data
	/// </summary>
	public abstract class BinaryDataInfo
	{
		public byte[] Data { get; }

		
		protected BinaryDataInfo( byte[] data )
		{
			Data = data;
		}


		protected ushort ToUInt16( int byteIndex, byte[] data = null )
		{
			data ??= Data;
			// The data is little-endian, so on big-endian hosts the bytes are reversed before
			// conversion.
			if( BitConverter.IsLittleEndian )
				return BitConverter.ToUInt16( data, byteIndex );
			else
				return BitConverter.ToUInt16( data.Skip( byteIndex ).Take( 2 ).Reverse().ToArray(), 0 );
		}


		protected uint ToUInt32( int byteIndex, byte[] data = null )
		{
			data ??= Data;
			if( BitConverter.IsLittleEndian )
				return BitConverter.ToUInt32( data, byteIndex );
			else
				return BitConverter.ToUInt32( data.Skip( byteIndex ).Take( 4 ).Reverse().ToArray(), 0 );
		}


		protected ulong ToUInt64( int byteIndex, byte[] data = null )
		{
			data ??= Data;
			if (BitConverter.IsLittleEndian)
				return BitConverter.ToUInt64( data, byteIndex );
			else
				return BitConverter.ToUInt64( data.Skip( byteIndex ).Take( 8 ).Reverse().ToArray(), 0 );
		}


		protected BigInteger ToBigInteger( int first, int last )
		{
			// The bytes are an unsigned little-endian count, so a set top bit stays positive.
			return new BigInteger( Data.Skip( first ).Take( last - first + 1 ).ToArray(), isUnsigned: true );
		}


		protected bool IsBitSet( int firstByteIndex, int lastByteIndex, int bitIndex )
		{
			int byteIndex = firstByteIndex;

			// Advance to byte containing this bit only
			byteIndex += bitIndex / 8;

			// Scope down to bit just within this byte
			bitIndex -= 8 * (bitIndex / 8);

			// Check for range violation
			if( byteIndex > lastByteIndex )
				throw new ArgumentOutOfRangeException( "bitIndex", bitIndex, "BitIndex is too large." );

			// Pull the bit's value
			return (Data[byteIndex] & (1 << bitIndex)) > 0;
		}


		protected bool IsBitSet( int byteIndex, int bitIndex )
		{
			if( bitIndex > 7 )
				throw new ArgumentOutOfRangeException( "bitIndex", bitIndex, "BitIndex must be < 8." );

			return (Data[byteIndex] & (1 << bitIndex)) > 0;
		}


		protected bool IsBitSet( int bitIndex )
		{
			// int.MaxValue turns off the range check, so only the array bounds limit bitIndex.
			return IsBitSet( 0, int.MaxValue, bitIndex );
		}


		protected byte[] ToDataBits( int firstBit, int lastBit )
		{
			if( lastBit < firstBit )
				throw new ArgumentOutOfRangeException( "lastBit", lastBit, "LastBit cannot be less than FirstBit." );

			int numBits = ( lastBit - firstBit + 1 ); // Inclusive +1
			// Rounded up to whole bytes, e.g. 12 bits need 2 bytes, with the upper 4 bits zero.
			int byteLen = numBits / 8;
			if( numBits % 8 != 0 )
				++byteLen;

			// Put all the bits into a BitArray
			BitArray sourceBits = new BitArray( Data );

			// Copy bits into a BitArray of selected length
			BitArray selectedBits = new BitArray( numBits, false );
			int      j            = 0;
			for( int i = firstBit; i <= lastBit; ++i )
			{
				selectedBits[ j++ ] = sourceBits[ i ];
			}

			// Convert that BitArray back into bytes
			byte[] ret = new byte[ byteLen ];
			selectedBits.CopyTo( ret, 0 );
			return ret;
		}


		protected string ToAsciiString( int first, int last )
		{
			// The range is inclusive, so first 4 and last 7 decode 4 bytes.
			return Encoding.ASCII.GetString( Data, first, last-first+1 );
		}


		protected byte[] ToData( int first, int last )
		{
			if( last < first )
				throw new ArgumentOutOfRangeException( "last", last, "Last cannot be less than first." );

			return Data.Skip( first ).Take( last - first + 1 ).ToArray();
		}


		protected byte[] ToNullTerminatedData( int first, int last )
		{
			if( last < first )
				throw new ArgumentOutOfRangeException( "last", last, "Last cannot be less than first." );

			// First find the null terminator, stopping at last if needed
			int numBytes = 0; 
			// Stops at the first zero byte; when there is none, all bytes through last are copied.
			for( int i = first; i <= last; ++i )
			{
				if( Data[ i ] == 0 )
					break;

				++numBytes;
			}

			// Copy from first for numBytes bytes
			byte[] ret = new byte[ numBytes ];
			System.Buffer.BlockCopy( Data, first, ret, 0, numBytes );
			return ret;
		}
	}
}
