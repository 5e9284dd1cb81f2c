/*
 * Packet that carries keyed, categorized application state as a BSON blob, tagged with a report
 * Guid and a UTC timestamp. The parameterless constructor prepares an outgoing packet at revision
 * 2 with the SetAppState type and the RequestAcknowledge flag added. TryParse reads the fields
 * that follow the base header, and ToBytes writes them after base.ToBytes in the same order:
 * revision, report id, timestamp, then key, category and BSON, each with a UInt16 byte-length
 * prefix.
 */
using System;
using System.Buffers;
using System.IO;
using System.Text;
using CyleNor.Extensions;

namespace CyleNor.Info.Packets;

public class SetAppStatePacketInfo : PacketInfo
{
    /// <summary>
    /// Parsing rejects any other revision, so this value and the field layout below must change
    /// together.
    /// </summary>
    private const ushort CurrentRevision = 2;

    public ushort Revision { get; private set; }
    public Guid ReportId { get; set; }
    public DateTime TimeStampUtc { get; set; }
    public string Key { get; set; }
    public string Category { get; set; }
    public byte[] AppStateBson { get; set; }

    public SetAppStatePacketInfo()
    {
        Revision = CurrentRevision;
        PacketType = PacketTypes.SetAppState;

        Flags |= PacketFlags.RequestAcknowledge;
    }

    public SetAppStatePacketInfo(ArraySegment<byte> data)
        : base(data)
    {
    }

    protected override bool TryParse(ArraySegment<byte> data, ref int index)
    {
        if (!base.TryParse(data, ref index))
            return false;

        // The fixed part is a 2-byte revision, a 16-byte Guid and an 8-byte timestamp, 26 bytes in
        // all.
        if (!data.HasMoreDataAt(index, 2 + 16 + 8))
            return false;

        Revision = BitConverter.ToUInt16(data.Array, data.Offset + index);
        index += 2;

        // A mismatched revision stops parsing here, and Revision keeps the received value.
        if (Revision != CurrentRevision)
            return false;

        ReportId = data.ToGuid(index);
        index += 16;

        TimeStampUtc = DateTime.FromBinary(BitConverter.ToInt64(data.Array, data.Offset + index));
        index += 8;

        if (!data.HasMoreDataAt(index, 2))
            return false;

        int keyLength = BitConverter.ToUInt16(data.Array, data.Offset + index);
        index += 2;

        if (!data.HasMoreDataAt(index, keyLength))
            return false;

        // Unlike ToUInt16StringAt, a zero length gives an empty string here, not null.
        Key = Encoding.UTF8.GetString(data.Array, data.Offset + index, keyLength);
        index += keyLength;

        if (!data.HasMoreDataAt(index, 2))
            return false;

        int categoryLength = BitConverter.ToUInt16(data.Array, data.Offset + index);
        index += 2;

        if (!data.HasMoreDataAt(index, categoryLength))
            return false;

        Category = Encoding.UTF8.GetString(data.Array, data.Offset + index, categoryLength);
        index += categoryLength;

        if (!data.HasMoreDataAt(index, 2))
            return false;

        int appStateBsonLength = BitConverter.ToUInt16(data.Array, data.Offset + index);
        index += 2;

        if (!data.HasMoreDataAt(index, appStateBsonLength))
            return false;

        // A zero-length blob leaves AppStateBson unassigned, so a null blob and an empty array
        // both read back as null.
        if (appStateBsonLength > 0)
        {
            AppStateBson = new byte[appStateBsonLength];
            Buffer.BlockCopy(data.Array, data.Offset + index, AppStateBson, 0, appStateBsonLength);
            index += appStateBsonLength;
        }

        return true;
    }

    public override byte[] ToBytes(PacketKeyInfo keyInfo)
    {
        var ms = new MemoryStream();
        ms.Write(base.ToBytes(keyInfo));
        ms.Write(BitConverter.GetBytes(Revision));
        ms.Write(ReportId.ToByteArray());
        ms.Write(BitConverter.GetBytes(TimeStampUtc.ToBinary()));

        // Key and Category must be non-null, because their byte counts are taken directly. Each is
        // limited to 65535 UTF-8 bytes so its length fits the UInt16 prefix.
        if (Encoding.UTF8.GetByteCount(Key) > ushort.MaxValue)
        {
            throw new Exception("Key is too long.");
        }
        byte[] keyBytes = Encoding.UTF8.GetBytes(Key);
        ms.Write(BitConverter.GetBytes((ushort)keyBytes.Length));
        ms.Write(keyBytes);

        if (Encoding.UTF8.GetByteCount(Category) > ushort.MaxValue)
        {
            throw new Exception("Category is too long.");
        }
        byte[] categoryBytes = Encoding.UTF8.GetBytes(Category);
        ms.Write(BitConverter.GetBytes((ushort)categoryBytes.Length));
        ms.Write(categoryBytes);

        // A null blob is written as a zero length with no payload.
        if (AppStateBson is not null)
        {
            if (AppStateBson.Length > ushort.MaxValue)
            {
                throw new Exception("AppStateBson is too long.");
            }
            ms.Write(BitConverter.GetBytes((ushort)AppStateBson.Length));
            ms.Write(AppStateBson);
        }
        else
        {
            ms.Write(BitConverter.GetBytes((ushort)0));
        }

        return ms.ToArray();
    }
}
