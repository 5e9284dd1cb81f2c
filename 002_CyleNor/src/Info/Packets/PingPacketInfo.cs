/*
 * Describes a ping whose optional body is a 16-byte Id followed by a length-prefixed byte payload.
 * TryParse treats each part as optional after the header. ToBytes always writes both, using a
 * length of zero when there is no payload.
 */
using CyleNor.Extensions;

namespace CyleNor.Info.Packets;

public class PingPacketInfo :
    PacketInfo
{
    #region Constructors

    public PingPacketInfo()
    {
        PacketType = PacketTypes.Ping;
    }

    public PingPacketInfo(
        ArraySegment<byte> data)
        : base(data)
    {
    }

    #endregion

    #region Properties

    public Guid Id { get; set; }
    public byte[] Data;

    #endregion

    #region Methods

    protected override bool TryParse(
        ArraySegment<byte> data,
        ref int index)
    {
        if (!base.TryParse(
            data,
            ref index))
        {
            return false;
        }

        // A packet that ends right after the header still parses successfully, with Id left as
        // Guid.Empty and Data untouched.
        if (!data.HasMoreDataAt(index, 16))
        {
            return true;
        }

        Id =
            data.ToGuid(
                index);

        index += 16;

        // If no length field follows, Data keeps whatever it held, which is null for a newly built
        // packet.
        if (data.HasMoreDataAt(index, 4))
        {
            var dataLength = data.ToInt32At(
                ref index);

            // A zero or negative length gives null Data. A positive length that runs past the end
            // fails the whole parse.
            if (dataLength > 0)
            {
                if (!data.HasMoreDataAt(index, dataLength))
                {
                    return false;
                }

                Data = new byte[dataLength];

                data.CopyToSpanAt(
                    ref index,
                    Data);
            }
            else
            {
                Data = null;
            }
        }

        return true;
    }

    public override byte[] ToBytes(
        PacketKeyInfo keyInfo)
    {
        var ms = new MemoryStream();

        ms.Write(
            base.ToBytes(
                keyInfo));

        ms.Write(
            Id.ToByteArray());

        // An empty array is also written with length 0, so new byte[0] comes back as null after a
        // round trip.
        if (Data != null)
        {
            ms.WriteInt32(
                Data.Length);

            ms.Write(
                Data);
        }
        else
        {
            ms.WriteInt32(0);
        }

        return ms.ToArray();
    }

    #endregion
}
