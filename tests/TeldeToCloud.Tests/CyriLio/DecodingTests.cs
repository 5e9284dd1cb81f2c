/*
 * Decodes ATA IDENTIFY and SMART blocks and NVMe identify, health and temperature data from
 * hand-built byte buffers. Each helper writes fields at fixed word or byte offsets and, where the
 * format has one, sets a final byte that makes the block's byte sum zero. The decoders' results
 * are then checked against values worked out from those bytes. One test also covers Ptr's
 * word-swap scope, which the ATA string decoding relies on.
 */
using System.Numerics;
using System.Runtime.InteropServices;
using System.Text;
using CyriLio;
using CyriLio.Acs;
using CyriLio.Info.Acs;
using CyriLio.Info.Acs.Smart;
using CyriLio.Info.Nvme;
using CyriLio.Util.Memory;
using static CyriLio.Info.Acs.Smart.SmartVendorAttribute;

namespace TeldeToCloud.Tests.CyriLio;

public class DecodingTests
{
    // ATA IDENTIFY stores two characters per word, high byte first.
    private static void PutAtaString(byte[] block, int word, int length, string text)
    {
        // Each pair of characters is stored swapped, so length must be even and at least as long
        // as text.
        var padded = Encoding.ASCII.GetBytes(text.PadRight(length));
        for (int i = 0; i < length; i += 2)
        {
            block[word * 2 + i] = padded[i + 1];
            block[word * 2 + i + 1] = padded[i];
        }
    }

    private static void PutWord(byte[] block, int word, ushort value) => BitConverter.GetBytes(value).CopyTo(block, word * 2);

    private static byte[] IdentifyBlock(bool signAndChecksum = true)
    {
        var block = new byte[512];
        PutAtaString(block, 10, 20, "SN0042");
        PutAtaString(block, 23, 8, "FW1.0");
        PutAtaString(block, 27, 40, "TEST MODEL 1TB");
        PutWord(block, 69, 0);                             // extended count not valid
        PutWord(block, 80, 0b0000_0110_0000_0000);        // ACS-2 and ACS-3
        PutWord(block, 83, 0b0100_0100_0000_0000);        // always-present + 48-bit
        // 1,953,525,168 sectors × 512 bytes gives the 1,000,204,886,016-byte Size.
        BitConverter.GetBytes(1_953_525_168UL).CopyTo(block, 200); // words 100-103
        PutWord(block, 106, 0b0110_0000_0000_0011);       // valid, 2^3 logical per physical
        if (signAndChecksum)
        {
            block[510] = 0xA5;
            // Byte 510 holds the 0xA5 signature. Byte 511 makes the sum of all 512 bytes a
            // multiple of 256, which is the rule IsChecksumValid checks.
            block[511] = (byte)(0x100 - block.Take(511).Sum(b => b) % 0x100);
        }
        return block;
    }

    [Fact]
    public void IdentifyDeviceInfo_DecodesStringsCapacityAndChecksum()
    {
        var info = new IdentifyDeviceInfo(IdentifyBlock());
        Assert.Equal("SN0042", info.Native.SerialNumber);
        Assert.Equal("FW1.0", info.Native.Firmware);
        Assert.Equal("TEST MODEL 1TB", info.Native.Model);
        // Bits 9 and 10 of word 80 are set; the highest, 10, gives the major version and the text
        // "ACS-3".
        Assert.Equal(10, info.MajorVersion);
        Assert.Equal("ACS-3", info.GetMajorVersionText());
        Assert.Equal(1_953_525_168UL, info.SectorCount);
        Assert.Equal(1_000_204_886_016UL, info.Size);
        Assert.Equal(512u, info.SectorSize);
        // 512 × 2^3 = 4096.
        Assert.Equal(4096u, info.PhysicalSectorSize);
        Assert.True(info.Native.IsChecksumValid);
        Assert.False(info.Native.IsAllZeros);
        Assert.False(Ptr.SwapWordBytesScope.IsActive); // the swap scope ends with the read
    }

    [Fact]
    public void IdentifyDeviceInfo_RejectsBadBlocks()
    {
        var corrupted = IdentifyBlock();
        corrupted[100] ^= 0x01;
        Assert.False(new IdentifyDeviceInfo(corrupted).Native.IsChecksumValid);
        // Without the 0xA5 signature no checksum is claimed, so the result is null rather than
        // false.
        Assert.Null(new IdentifyDeviceInfo(IdentifyBlock(signAndChecksum: false)).Native.IsChecksumValid);
        Assert.True(new IdentifyDeviceInfo(new byte[512]).Native.IsAllZeros);
        Assert.Throws<ArgumentException>(() => new IdentifyDeviceInfo(new byte[100]));

        // without 48-bit addressing a count beyond 28 bits is unusable
        var lba28 = IdentifyBlock();
        PutWord(lba28, 83, 0b0100_0000_0000_0000);
        // Bytes 120–123 are words 60–61, the 28-bit sector count. 0x1000_0000 is 2^28, one more
        // than 28 bits can hold.
        BitConverter.GetBytes(0x1000_0000u).CopyTo(lba28, 120);
        Assert.Null(new IdentifyDeviceInfo(lba28).SectorCount);
    }

    [Fact]
    public void Ptr_SwapScopeAppliesToBytesAndStringsOnly()
    {
        var data = new byte[] { (byte)'B', (byte)'A', 0x34, 0x12 };
        var handle = GCHandle.Alloc(data, GCHandleType.Pinned);
        try
        {
            var ptr = handle.AddrOfPinnedObject();
            using (Ptr.SwapWordBytesScope.Create(true))
            {
                // With the swap scope on, strings are read with each byte pair swapped ("BA"
                // becomes "AB"). The ushort is still read little-endian, and GetBytes can turn the
                // swap off.
                Assert.Equal("AB", Ptr.GetAsciiStringAt(ptr, 0, 2));
                Assert.Equal(0x1234, Ptr.GetUShortAt(ptr, 2));
                Assert.Equal(new byte[] { (byte)'B', (byte)'A' }, Ptr.GetBytes(ptr, 0, 2, swap: false));
                using (Ptr.SwapWordBytesScope.Create(false))
                    Assert.Equal("BA", Ptr.GetAsciiStringAt(ptr, 0, 2));
                // The inner scope set to false has ended, so the outer one applies again.
                Assert.True(Ptr.SwapWordBytesScope.IsActive);
            }
            Assert.Equal(1, ptr.GetNibbleAt(3, 4)); // high nibble of 0x12
        }
        finally
        {
            handle.Free();
        }
    }

    private static byte[] SmartBlock(params (byte id, byte value, byte worst, ulong raw)[] attributes)
    {
        var block = new byte[512];
        for (int i = 0; i < attributes.Length; i++)
        {
            // Attribute entries start after the 2-byte revision and take 12 bytes each: ID at 0,
            // value at 3, worst at 4 and a 6-byte raw value at 5.
            int o = 2 + i * 12;
            block[o] = attributes[i].id;
            block[o + 3] = attributes[i].value;
            block[o + 4] = attributes[i].worst;
            BitConverter.GetBytes(attributes[i].raw).AsSpan(0, 6).CopyTo(block.AsSpan(o + 5));
        }
        block[511] = (byte)(0x100 - block.Take(511).Sum(b => b) % 0x100);
        return block;
    }

    /// <summary>
    /// The four lookups supply, in order, the raw-value format, the warning type, the attribute
    /// type and the display name for an attribute ID.
    /// </summary>
    private static readonly SmartAttributeMeaningsLookup Meanings = new(
        id => id == 194 ? RawHumanFormats.TemperatureCWithMinMax : RawHumanFormats.Raw6,
        id => id == 5 ? WarningTypes.ReallocatedSectorCount : WarningTypes.None,
        id => id == 194 ? AttributeTypes.DiskTemperature : AttributeTypes.None,
        id => id == 5 ? "Reallocated Sectors Count" : id == 194 ? "Temperature" : $"Attribute {id}");

    [Fact]
    public void Smart_AttributesAndThresholdsGiveMeaningsWarningsAndFailures()
    {
        var attributes = new Smart.SMART_ATTRIBUTE_DATA();
        // The raw value of attribute 194 holds 0x28 = 40 in its low byte, 0x19 = 25 in byte 2 and
        // 0x2D = 45 in byte 4, read as current, minimum and maximum temperature.
        attributes.FromBytes(SmartBlock((5, 100, 100, 8), (194, 70, 60, 0x0000_2D19_0028UL), (9, 20, 10, 1200)));
        Assert.True(attributes.IsChecksumValid);

        var thresholdBlock = new byte[512];
        // Threshold entries use the same 12-byte layout, with the ID at 0 and the threshold at 1.
        // This gives attribute 5 a threshold of 36 and attribute 9 a threshold of 25.
        thresholdBlock[2] = 5; thresholdBlock[3] = 36;
        thresholdBlock[14] = 9; thresholdBlock[15] = 25;
        var thresholds = new Smart.SMART_THRESHOLD_DATA();
        thresholds.FromBytes(thresholdBlock);

        var data = new SmartAttributeThresholdData(attributes, thresholds, Meanings);
        var pairs = data.AttributeThresholdPairs.ToDictionary(p => p.Attribute.Native.ID);
        Assert.Equal(3, pairs.Count);
        Assert.Equal("Reallocated Sectors Count", pairs[5].Attribute.Name);
        Assert.True(pairs[5].Attribute.HasWarning().Result); // 8 reallocated sectors
        Assert.False(pairs[5].IsPastThreshold());
        Assert.True(pairs[9].IsPastThreshold());             // 20 < 25
        // The worst value, 10, is also below 25.
        Assert.True(pairs[9].WasPastThreshold());
        Assert.False(pairs[194].IsPastThreshold());          // no threshold given

        var smart = new SmartAttributeData(attributes, Meanings);
        // The temperature comes from the raw low byte (40), not from the normalized value 70.
        Assert.Equal(40, smart.GetAttributeTypeNormalizedValue(AttributeTypes.DiskTemperature));
        Assert.StartsWith("40", smart.GetAttributeByType(AttributeTypes.DiskTemperature)!.GetRawHumanText());
        Assert.Contains("Max 45", smart.GetAttributeByType(AttributeTypes.DiskTemperature)!.GetRawHumanText());
        Assert.Null(smart.GetAttributeByType(AttributeTypes.PowerOnTime));
    }

    [Fact]
    public void Smart_DefaultMeaningsNameTheCommonAttributes()
    {
        var attributes = new Smart.SMART_ATTRIBUTE_DATA();
        attributes.FromBytes(SmartBlock((5, 100, 100, 0), (194, 70, 60, 35)));
        var smart = new SmartAttributeData(attributes);
        Assert.Equal("Reallocated Sectors Count", smart.Attributes.Single(a => a.Native.ID == 5).Name);
        // The default lookup is used here, and it also reads the temperature from the raw value,
        // 35.
        Assert.Equal(35, smart.GetAttributeTypeNormalizedValue(AttributeTypes.DiskTemperature));

        var shortBlock = new Smart.SMART_ATTRIBUTE_DATA();
        // A 10-byte block is too short for any attribute entry, so the list is empty.
        shortBlock.FromBytes(new byte[10]);
        Assert.Empty(new SmartAttributeData(shortBlock).Attributes);
    }

    [Fact]
    public void Smart_ExtendedSelfTestPollingTakesTheWordAt375WhenItsByteIsFull()
    {
        var block = new byte[512];
        block[373] = 0xFF;                    // too long for the byte
        block[375] = 0x23; block[376] = 0x01; // 0x0123 = 291 minutes
        var attributes = new Smart.SMART_ATTRIBUTE_DATA();
        attributes.FromBytes(block);
        Assert.Equal(new TimeSpan(4, 51, 0), attributes.ExtendedSelfTestRecommendedPolling);
    }

    [Fact]
    public void Nvme_OrganizationUniqueIdentifierIsTheThreeBytesBeforeTheMultiPathByte()
    {
        var identify = new byte[4096];
        identify[0x49] = 0x38; identify[0x4A] = 0x25; identify[0x4B] = 0x00; // OUI 00-25-38, least significant byte first
        identify[0x4C] = 0x01;                                                // CMIC
        // The three bytes at 0x49–0x4B, taken least significant byte first, give 0x002538.
        Assert.Equal(0x002538u, new ControllerIdentifyInfo(identify).OrganizationUniqueIdentifier);
    }

    [Fact]
    public void Nvme_ControllerIdentifyAndHealthLog()
    {
        var identify = new byte[4096];
        BitConverter.GetBytes((ushort)0x1234).CopyTo(identify, 0);
        Encoding.ASCII.GetBytes("SN-TEST-0001      ").CopyTo(identify, 0x04);
        Encoding.ASCII.GetBytes("TEST NVME DRIVE 1TB".PadRight(40)).CopyTo(identify, 0x18);
        Encoding.ASCII.GetBytes("FW-0001A").CopyTo(identify, 0x40);
        // 2^5 = 32, which is the expected MaximumDataTransferSize.
        identify[0x4D] = 5;
        BitConverter.GetBytes(200_000u).CopyTo(identify, 0x54);  // RTD3 resume latency in microseconds
        BitConverter.GetBytes(70_000u).CopyTo(identify, 0x58);   // RTD3 entry latency in microseconds
        // In 0x02, bit 0 (slot 1 read-only) is clear and bits 1–3 hold the slot count, 1.
        identify[0x104] = 0x02;                                   // one firmware slot, slot 1 writable
        var controller = new ControllerIdentifyInfo(identify);
        Assert.Equal(0x1234, controller.VendorID);
        Assert.Equal("SN-TEST-0001", controller.SerialNumber);
        Assert.Equal("TEST NVME DRIVE 1TB", controller.ModelNumber);
        Assert.Equal("FW-0001A", controller.FirmwareRevision);
        Assert.Equal(new BigInteger(32), controller.MaximumDataTransferSize);
        Assert.Equal(TimeSpan.FromMilliseconds(200), controller.Rtd3ResumeLatency);
        Assert.Equal(TimeSpan.FromMilliseconds(70), controller.Rtd3EntryLatency);
        Assert.Equal(1, controller.FirmwareSlotCount);
        Assert.False(controller.FirmwareUpdates.HasFlag(ControllerIdentifyInfo.FirmwareUpdatesEnum.FirstFirmwareSlot1IsReadOnly));
        // A 512-byte buffer is shorter than the 4096-byte identify structure.
        Assert.ThrowsAny<Exception>(() => new ControllerIdentifyInfo(new byte[512]));

        var log = new byte[512];
        // Bit 0 of the critical warning byte is the spare-capacity warning.
        log[0] = 0x01;
        BitConverter.GetBytes((ushort)318).CopyTo(log, 1);
        // Byte 5 is the percentage used. Bytes 3 and 4 sit between it and the temperature.
        log[3] = 9; log[4] = 10; log[5] = 3;
        // Data units are 16-byte counters, each unit being 512,000 bytes, so 1000 units are
        // 512,000,000 bytes.
        BitConverter.GetBytes(1000UL).CopyTo(log, 32);
        log[63] = 0x80;                                     // top bit of the 128-bit written count
        BitConverter.GetBytes(1234UL).CopyTo(log, 128);
        var health = new LogHealthInfo(log);
        Assert.Equal(LogHealthInfo.CriticalWarningsEnum.SpareCapacityBelowThreshold, health.CriticalWarnings);
        Assert.Equal(318, health.CompositeTemperature);
        Assert.Equal((byte)3, health.PercentageUsed);
        Assert.Equal(new BigInteger(1000 * 512000), health.DataUnitsRead);
        Assert.Equal(BigInteger.Pow(2, 127) * 512000, health.DataUnitsWritten);
        Assert.Equal(new BigInteger(1234), health.PowerOnHours);

        // 1300 is outside the accepted range, so CompositeTemperature reports 0.
        BitConverter.GetBytes((ushort)1300).CopyTo(log, 1); // out of range reading
        Assert.Equal(0, new LogHealthInfo(log).CompositeTemperature);
    }

    [Fact]
    public void Nvme_TemperatureInfoReadsTheDescriptorAndItsSensors()
    {
        var descriptor = new TemperatureInfo.STORAGE_TEMPERATURE_DATA_DESCRIPTOR
        { Version = 1, CriticalTemperature = 85, WarningTemperature = 75, InfoCount = 2, Reserved0 = new byte[2], Reserved1 = new uint[2] };
        int descriptorSize = Marshal.SizeOf<TemperatureInfo.STORAGE_TEMPERATURE_DATA_DESCRIPTOR>();
        int infoSize = Marshal.SizeOf<TemperatureInfo.STORAGE_TEMPERATURE_INFO>();
        var buffer = new byte[descriptorSize + 2 * infoSize];
        var handle = GCHandle.Alloc(buffer, GCHandleType.Pinned);
        try
        {
            var ptr = handle.AddrOfPinnedObject();
            // The descriptor is written first, then InfoCount sensor entries one after another.
            // The pinned handle only lets Marshal write into the array; once it is freed, the
            // array itself is what gets decoded.
            Marshal.StructureToPtr(descriptor, ptr, false);
            for (ushort i = 0; i < 2; i++)
                Marshal.StructureToPtr(new TemperatureInfo.STORAGE_TEMPERATURE_INFO { Index = i, Temperature = (short)(40 + i), OverThreshold = 80 },
                    ptr + descriptorSize + i * infoSize, false);
        }
        finally
        {
            handle.Free();
        }

        var temperatures = new TemperatureInfo(buffer);
        Assert.Equal(85, temperatures.StorageTemperatureDataDescriptor.CriticalTemperature);
        Assert.Equal(new short[] { 40, 41 }, temperatures.StorageTemperatureInfos.Select(t => t.Temperature));
    }
}
