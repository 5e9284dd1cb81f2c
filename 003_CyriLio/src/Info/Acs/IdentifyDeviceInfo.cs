using static CyriLio.Acs.Native;
using CyriLio.Util.Memory;
using System;

namespace CyriLio.Info.Acs
{
    /// <summary>
    /// Provides information about an ACS device based on its Identify Device response.
    /// </summary>
    public class IdentifyDeviceInfo
    {
        /// <summary>
        /// This structure is the only state, and every property reads it again on each call, so
        /// nothing is cached between reads.
        /// </summary>
        ACS_IDENTIFY_DEVICE _native;

        /// <summary>
        /// Initializes a new instance of the <see cref="IdentifyDeviceInfo"/> class.
        /// </summary>
        /// <param name="native">The Identify Device response structure.</param>
        public IdentifyDeviceInfo(ACS_IDENTIFY_DEVICE native)
        {
            // The structure is stored as given. Every property is derived from it on demand.
            _native = native;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="IdentifyDeviceInfo"/> class.
        /// </summary>
        /// <param name="data">Identify Device response</param>
        public IdentifyDeviceInfo(byte[] data)
        {
            ACS_IDENTIFY_DEVICE identifyDeviceResponse = new ACS_IDENTIFY_DEVICE();
            // The buffer must be at least the size of the structure. Longer buffers are accepted,
            // and bytes beyond the structure size are not part of the check.
            if (data.Length < identifyDeviceResponse.FromSizeOf())
            {
                throw new ArgumentException("Data length is less than ACS_IDENTIFY_DEVICE structure size.", nameof(data));
            }
            // The structure is filled in full before it is stored, so the instance never holds a
            // half-read response.
            identifyDeviceResponse.FromBytes(data);
            _native = identifyDeviceResponse;
        }

        /// <summary>
        /// Gets the Identify Device response structure.
        /// </summary>
        public ACS_IDENTIFY_DEVICE Native { get => _native; }

        /// <summary>
        /// Gets the major version of the ACS standard supported by the device.
        /// </summary>
        public int? MajorVersion
        {
            get
            {
                ACS_IDENTIFY_DEVICE identify = this.Native;
                // Bits are tested from the newest standard down, so a device that sets several
                // version bits reports the highest one. ACS-4 maps to 11, and ATA-1 maps to 1.
                if ((identify.MajorVersion & MajorVersions.ACS_4) == MajorVersions.ACS_4)
                    return 11;
                if ((identify.MajorVersion & MajorVersions.ACS_3) == MajorVersions.ACS_3)
                    return 10;
                if ((identify.MajorVersion & MajorVersions.ACS_2) == MajorVersions.ACS_2)
                    return 9;
                if ((identify.MajorVersion & MajorVersions.ATA8_ACS) == MajorVersions.ATA8_ACS)
                    return 8;
                if ((identify.MajorVersion & MajorVersions.ATA_ATAPI_7) == MajorVersions.ATA_ATAPI_7)
                    return 7;
                if ((identify.MajorVersion & MajorVersions.ATA_ATAPI_6) == MajorVersions.ATA_ATAPI_6)
                    return 6;
                if ((identify.MajorVersion & MajorVersions.ATA_ATAPI_5) == MajorVersions.ATA_ATAPI_5)
                    return 5;
                if ((identify.MajorVersion & MajorVersions.ATA_ATAPI_4) == MajorVersions.ATA_ATAPI_4)
                    return 4;
                if ((identify.MajorVersion & MajorVersions.ATA_3) == MajorVersions.ATA_3)
                    return 3;
                if ((identify.MajorVersion & MajorVersions.ATA_2) == MajorVersions.ATA_2)
                    return 2;
                if ((identify.MajorVersion & MajorVersions.ATA_1) == MajorVersions.ATA_1)
                    return 1;
                // Null means no known version bit is set. Callers such as GetSataSpeedText depend
                // on this value.
                return null;
            }
        }

        /// <summary>
        /// Gets the SATA compliance of the device, as reported in the Identify Device response.
        /// </summary>
        public SataCompliances SataCompliance
        {
            get
            {
                ACS_IDENTIFY_DEVICE identifyDeviceResponse = this.Native;
                // The newer version bits are decided first, as such drives may set older bits too.
                // The transport field is checked first when it is known. Only a serial or parallel
                // transport gives a direct answer. Any other transport, such as PCIe, falls through to
                // the capabilities test below.
                if (identifyDeviceResponse.MajorVersion.IsFlagSet(MajorVersions.ATA8_ACS) ||
                    identifyDeviceResponse.MajorVersion.IsFlagSet(MajorVersions.ACS_2) ||
                    identifyDeviceResponse.MajorVersion.IsFlagSet(MajorVersions.ACS_3) ||
                    identifyDeviceResponse.MajorVersion.IsFlagSet(MajorVersions.ACS_4))
                {
                    if (identifyDeviceResponse.TransportKnown)
                    {
                        if (identifyDeviceResponse.TransportType == TransportMajorTypes.Serial)
                            return SataCompliances.Sata;
                        if (identifyDeviceResponse.TransportType == TransportMajorTypes.Parallel)
                            return SataCompliances.Pata;
                    }

                    if (identifyDeviceResponse.SataCapabilitiesKnown)
                        return SataCompliances.Sata;
                    // With no transport answer and no SATA capabilities, the device is assumed to
                    // be parallel rather than indeterminate.
                    return SataCompliances.Pata;
                }
                // For versions 5 to 7 only the SATA capabilities word tells serial from
                // indeterminate, and a parallel result is never returned here.
                if (identifyDeviceResponse.MajorVersion.IsFlagSet(MajorVersions.ATA_ATAPI_5) ||
                    identifyDeviceResponse.MajorVersion.IsFlagSet(MajorVersions.ATA_ATAPI_6) ||
                    identifyDeviceResponse.MajorVersion.IsFlagSet(MajorVersions.ATA_ATAPI_7))
                {
                    if (identifyDeviceResponse.SataCapabilitiesKnown)
                        return SataCompliances.Sata;
                    return SataCompliances.Indeterminate;
                }
                // Versions 1 to 4 are reported as parallel without looking at any capability or
                // transport field.
                if (identifyDeviceResponse.MajorVersion.IsFlagSet(MajorVersions.ATA_ATAPI_4) ||
                    identifyDeviceResponse.MajorVersion.IsFlagSet(MajorVersions.ATA_3) ||
                    identifyDeviceResponse.MajorVersion.IsFlagSet(MajorVersions.ATA_2) ||
                    identifyDeviceResponse.MajorVersion.IsFlagSet(MajorVersions.ATA_1))
                {
                    return SataCompliances.Pata;
                }

                // This is reached only when no recognised version bit is set at all.
                return SataCompliances.Indeterminate;
            }
        }

        /// <summary>
        /// Gets the SATA specification text as reported in the Identify Device response. (e.g. "SATA Rev 3.0")
        /// </summary>
        public string GetSataSpecText()
        {
            ACS_IDENTIFY_DEVICE identifyDeviceResponse = this.Native;
            if (identifyDeviceResponse.MajorVersion.IsFlagSet(MajorVersions.ATA8_ACS) ||
                identifyDeviceResponse.MajorVersion.IsFlagSet(MajorVersions.ACS_2) ||
                identifyDeviceResponse.MajorVersion.IsFlagSet(MajorVersions.ACS_3) ||
                identifyDeviceResponse.MajorVersion.IsFlagSet(MajorVersions.ACS_4))
            {
                // Revision bits are read only when the transport is known and is serial or PCIe.
                // In every other case the generic "SATA" text is returned.
                if (identifyDeviceResponse.TransportKnown &&
                    (identifyDeviceResponse.TransportType == TransportMajorTypes.Serial ||
                     identifyDeviceResponse.TransportType == TransportMajorTypes.PCIe))
                {
                    // The checks run from the newest revision down, so a device that sets several
                    // revision bits is reported by its highest one.
                    if (identifyDeviceResponse.TransportSerialPcie.IsFlagSet(TransportMajorTypesSerialPcie.SataRev3_5))
                        return "SATA Rev 3.5";
                    if (identifyDeviceResponse.TransportSerialPcie.IsFlagSet(TransportMajorTypesSerialPcie.SataRev3_4))
                        return "SATA Rev 3.4";
                    if (identifyDeviceResponse.TransportSerialPcie.IsFlagSet(TransportMajorTypesSerialPcie.SataRev3_3))
                        return "SATA Rev 3.3";
                    if (identifyDeviceResponse.TransportSerialPcie.IsFlagSet(TransportMajorTypesSerialPcie.SataRev3_2))
                        return "SATA Rev 3.2";
                    if (identifyDeviceResponse.TransportSerialPcie.IsFlagSet(TransportMajorTypesSerialPcie.SataRev3_1))
                        return "SATA Rev 3.1";
                    if (identifyDeviceResponse.TransportSerialPcie.IsFlagSet(TransportMajorTypesSerialPcie.SataRev3_0))
                        return "SATA Rev 3.0";
                    if (identifyDeviceResponse.TransportSerialPcie.IsFlagSet(TransportMajorTypesSerialPcie.SataRev2_6))
                        return "SATA Rev 2.6";
                    if (identifyDeviceResponse.TransportSerialPcie.IsFlagSet(TransportMajorTypesSerialPcie.SataRev2_5))
                        return "SATA Rev 2.5";
                    if (identifyDeviceResponse.TransportSerialPcie.IsFlagSet(TransportMajorTypesSerialPcie.SataII_Extension))
                        return "SATA II (Rev 1.2)";
                    if (identifyDeviceResponse.TransportSerialPcie.IsFlagSet(TransportMajorTypesSerialPcie.Sata1_0a))
                        return "SATA I (Rev 1.0a)";
                }
            }

            return "SATA";
        }

        /// <summary>
        /// Gets a description of the device's supported or selected SATA speed, if available.
        /// </summary>
        public string GetSataSpeedText()
        {
            ACS_IDENTIFY_DEVICE identifyDeviceResponse = this.Native;
            // MajorVersion is nullable. A null version fails this comparison, so devices that
            // report no version get null here.
            if (MajorVersion >= 6)
            {
                if (identifyDeviceResponse.SataCapabilitiesKnown)
                {
                    string supportedSpeed = "";
                    // Only the highest supported generation is named. If no generation bit is set,
                    // supportedSpeed stays empty.
                    if (identifyDeviceResponse.SataCapabilities.IsFlagSet<SataCapabilityFlags>(SataCapabilityFlags.SataGen3SignalingSpeed_6_0_Gbs))
                        supportedSpeed = "6.0 Gbps Max";
                    else if (identifyDeviceResponse.SataCapabilities.IsFlagSet<SataCapabilityFlags>(SataCapabilityFlags.SataGen2SignalingSpeed_3_0_Gbs))
                        supportedSpeed = "3.0 Gbps Max";
                    else if (identifyDeviceResponse.SataCapabilities.IsFlagSet<SataCapabilityFlags>(SataCapabilityFlags.SataGen1SignalingSpeed_1_5_Gbs))
                        supportedSpeed = "1.5 Gbps Max";
                    // A zero negotiated speed means none is reported, and the text falls back to
                    // the supported maximum alone.
                    if (identifyDeviceResponse.SataNegotiatedSignalingSpeed != 0)
                    {
                        string actualSpeed = identifyDeviceResponse.SataNegotiatedSignalingSpeed switch
                        {
                            SataNegotiatedSignalingSpeeds.SataGen1SignalingSpeed_1_5_Gbs => "1.5 Gbps",
                            SataNegotiatedSignalingSpeeds.SataGen2SignalingSpeed_3_0_Gbs => "3.0 Gbps",
                            SataNegotiatedSignalingSpeeds.SataGen3SignalingSpeed_6_0_Gbs => "6.0 Gbps",
                            _ => ""
                        };
                        // An unrecognised negotiated value gives an empty string, so only the
                        // supported maximum is returned. If that is also empty, the result is an
                        // empty string, not null.
                        if (!string.IsNullOrEmpty(actualSpeed))
                            return $"{actualSpeed} of {supportedSpeed}";
                        return supportedSpeed;
                    }
                    else
                    {
                        // With no negotiated speed and no supported generation, control falls
                        // through and null is returned.
                        if (!string.IsNullOrEmpty(supportedSpeed))
                            return supportedSpeed;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Gets a description of the device's PATA speed, if available.
        /// </summary>
        public string GetPataSpeedText()
        {
            ACS_IDENTIFY_DEVICE identifyDeviceResponse = this.Native;
            var sataCompliance = this.SataCompliance;
            // Transfer rates are reported only for devices classed as parallel. Serial and
            // indeterminate devices get null.
            if (sataCompliance == SataCompliances.Pata)
            {
                // Multiword DMA modes are checked before Ultra DMA modes, and lower modes before
                // higher ones. The first selected flag found decides the rate.
                if ((identifyDeviceResponse.MultiwordDma & MultiwordDmaModes.MultiwordDmaMode0Selected) == MultiwordDmaModes.MultiwordDmaMode0Selected)
                {
                    return "4.2 MB/s";
                }
                if ((identifyDeviceResponse.MultiwordDma & MultiwordDmaModes.MultiwordDmaMode1Selected) == MultiwordDmaModes.MultiwordDmaMode1Selected)
                {
                    return "13.3 MB/s";
                }
                if ((identifyDeviceResponse.MultiwordDma & MultiwordDmaModes.MultiwordDmaMode2Selected) == MultiwordDmaModes.MultiwordDmaMode2Selected)
                {
                    return "16.7 MB/s";
                }
                if ((identifyDeviceResponse.UltraDma & UltraDmaModes.UdmaMode0Selected) == UltraDmaModes.UdmaMode0Selected)
                {
                    return "16.7 MB/s";
                }
                if ((identifyDeviceResponse.UltraDma & UltraDmaModes.UdmaMode1Selected) == UltraDmaModes.UdmaMode1Selected)
                {
                    return "25.0 MB/s";
                }
                if ((identifyDeviceResponse.UltraDma & UltraDmaModes.UdmaMode2Selected) == UltraDmaModes.UdmaMode2Selected)
                {
                    return "33.4 MB/s";
                }
                if ((identifyDeviceResponse.UltraDma & UltraDmaModes.UdmaMode3Selected) == UltraDmaModes.UdmaMode3Selected)
                {
                    return "44.4 MB/s";
                }
                if ((identifyDeviceResponse.UltraDma & UltraDmaModes.UdmaMode4Selected) == UltraDmaModes.UdmaMode4Selected)
                {
                    return "66.7 MB/s";
                }
                if ((identifyDeviceResponse.UltraDma & UltraDmaModes.UdmaMode5Selected) == UltraDmaModes.UdmaMode5Selected)
                {
                    return "100 MB/s";
                }
                if ((identifyDeviceResponse.UltraDma & UltraDmaModes.UdmaMode6Selected) == UltraDmaModes.UdmaMode6Selected)
                {
                    return "133 MB/s";
                }
            }
            return null;
        }

        /// <summary>
        /// Gets the text of the selected DMA mode, if available.
        /// </summary>
        public string GetSelectedDmaModeText()
        {
            ACS_IDENTIFY_DEVICE identifyDeviceResponse = this.Native;
            // The same check order as GetPataSpeedText is used, so the mode name here and the rate
            // there describe the same flag. An empty string means no mode is selected.
            if ((identifyDeviceResponse.MultiwordDma & MultiwordDmaModes.MultiwordDmaMode0Selected) == MultiwordDmaModes.MultiwordDmaMode0Selected)
                return "Multiword DMA Mode 0";
            if ((identifyDeviceResponse.MultiwordDma & MultiwordDmaModes.MultiwordDmaMode1Selected) == MultiwordDmaModes.MultiwordDmaMode1Selected)
                return "Multiword DMA Mode 1";
            if ((identifyDeviceResponse.MultiwordDma & MultiwordDmaModes.MultiwordDmaMode2Selected) == MultiwordDmaModes.MultiwordDmaMode2Selected)
                return "Multiword DMA Mode 2";
            if ((identifyDeviceResponse.UltraDma & UltraDmaModes.UdmaMode0Selected) == UltraDmaModes.UdmaMode0Selected)
                return "Ultra DMA Mode 0";
            if ((identifyDeviceResponse.UltraDma & UltraDmaModes.UdmaMode1Selected) == UltraDmaModes.UdmaMode1Selected)
                return "Ultra DMA Mode 1";
            if ((identifyDeviceResponse.UltraDma & UltraDmaModes.UdmaMode2Selected) == UltraDmaModes.UdmaMode2Selected)
                return "Ultra DMA Mode 2";
            if ((identifyDeviceResponse.UltraDma & UltraDmaModes.UdmaMode3Selected) == UltraDmaModes.UdmaMode3Selected)
                return "Ultra DMA Mode 3";
            if ((identifyDeviceResponse.UltraDma & UltraDmaModes.UdmaMode4Selected) == UltraDmaModes.UdmaMode4Selected)
                return "Ultra DMA Mode 4";
            if ((identifyDeviceResponse.UltraDma & UltraDmaModes.UdmaMode5Selected) == UltraDmaModes.UdmaMode5Selected)
                return "Ultra DMA Mode 5";
            if ((identifyDeviceResponse.UltraDma & UltraDmaModes.UdmaMode6Selected) == UltraDmaModes.UdmaMode6Selected)
                return "Ultra DMA Mode 6";
            return "";
        }

        /// <summary>
        /// Gets the text of the highest supported Ultra DMA mode, if available.
        /// </summary>
        public string GetSupportedUltraDmaModeText()
        {
            ACS_IDENTIFY_DEVICE identifyDeviceResponse = this.Native;
            // The search runs from the highest mode down, so the best supported Ultra DMA mode is
            // returned. An empty string means none is supported.
            if (identifyDeviceResponse.UltraDma.IsFlagSet<UltraDmaModes>(UltraDmaModes.UdmaMode6Supported))
                return "Ultra DMA Mode 6";
            if (identifyDeviceResponse.UltraDma.IsFlagSet<UltraDmaModes>(UltraDmaModes.UdmaMode5Supported))
                return "Ultra DMA Mode 5";
            if (identifyDeviceResponse.UltraDma.IsFlagSet<UltraDmaModes>(UltraDmaModes.UdmaMode4Supported))
                return "Ultra DMA Mode 4";
            if (identifyDeviceResponse.UltraDma.IsFlagSet<UltraDmaModes>(UltraDmaModes.UdmaMode3Supported))
                return "Ultra DMA Mode 3";
            if (identifyDeviceResponse.UltraDma.IsFlagSet<UltraDmaModes>(UltraDmaModes.UdmaMode2Supported))
                return "Ultra DMA Mode 2";
            if (identifyDeviceResponse.UltraDma.IsFlagSet<UltraDmaModes>(UltraDmaModes.UdmaMode1Supported))
                return "Ultra DMA Mode 1";
            if (identifyDeviceResponse.UltraDma.IsFlagSet<UltraDmaModes>(UltraDmaModes.UdmaMode0Supported))
                return "Ultra DMA Mode 0";
            return "";
        }

        /// <summary>
        /// Gets the text of the highest supported Multiword DMA mode, if available.
        /// </summary>
        public string GetSupportedMultiwordDmaModeText()
        {
            ACS_IDENTIFY_DEVICE identifyDeviceResponse = this.Native;
            // The search runs from the highest mode down. An empty string means no Multiword DMA
            // mode is supported.
            if (identifyDeviceResponse.MultiwordDma.IsFlagSet<MultiwordDmaModes>(MultiwordDmaModes.MultiwordDma2Supported))
                return "Multiword DMA Mode 2";
            if (identifyDeviceResponse.MultiwordDma.IsFlagSet<MultiwordDmaModes>(MultiwordDmaModes.MultiwordDma1Supported))
                return "Multiword DMA Mode 1";
            if (identifyDeviceResponse.MultiwordDma.IsFlagSet<MultiwordDmaModes>(MultiwordDmaModes.MultiwordDma0Supported))
                return "Multiword DMA Mode 0";
            return "";
        }

        /// <summary>
        /// Gets the text of the major ACS version supported by the device, if available.
        /// </summary>
        public string GetMajorVersionText()
        {
            ACS_IDENTIFY_DEVICE identifyDeviceResponse = this.Native;
            // This uses the same newest-first order as MajorVersion, so the text and the number
            // always agree. An empty string stands for a null version.
            if ((identifyDeviceResponse.MajorVersion & MajorVersions.ACS_4) == MajorVersions.ACS_4)
                return "ACS-4";
            if ((identifyDeviceResponse.MajorVersion & MajorVersions.ACS_3) == MajorVersions.ACS_3)
                return "ACS-3";
            if ((identifyDeviceResponse.MajorVersion & MajorVersions.ACS_2) == MajorVersions.ACS_2)
                return "ACS-2";
            if ((identifyDeviceResponse.MajorVersion & MajorVersions.ATA8_ACS) == MajorVersions.ATA8_ACS)
                return "ATA8-ACS";
            if ((identifyDeviceResponse.MajorVersion & MajorVersions.ATA_ATAPI_7) == MajorVersions.ATA_ATAPI_7)
                return "ATA/ATAPI-7";
            if ((identifyDeviceResponse.MajorVersion & MajorVersions.ATA_ATAPI_6) == MajorVersions.ATA_ATAPI_6)
                return "ATA/ATAPI-6";
            if ((identifyDeviceResponse.MajorVersion & MajorVersions.ATA_ATAPI_5) == MajorVersions.ATA_ATAPI_5)
                return "ATA/ATAPI-5";
            if ((identifyDeviceResponse.MajorVersion & MajorVersions.ATA_ATAPI_4) == MajorVersions.ATA_ATAPI_4)
                return "ATA/ATAPI-4";
            if ((identifyDeviceResponse.MajorVersion & MajorVersions.ATA_3) == MajorVersions.ATA_3)
                return "ATA-3";
            if ((identifyDeviceResponse.MajorVersion & MajorVersions.ATA_2) == MajorVersions.ATA_2)
                return "ATA-2";
            if ((identifyDeviceResponse.MajorVersion & MajorVersions.ATA_1) == MajorVersions.ATA_1)
                return "ATA-1";

            return "";
        }

        /// <summary>
        /// Gets the total number of sectors on the device, if available.
        /// </summary>
        public ulong? SectorCount
        {
            get
            {
                ACS_IDENTIFY_DEVICE identifyDeviceResponse = this.Native;
                // This word is trusted only when its always-present bit is set and its
                // never-present bit is clear. Failing either test means the word holds no valid
                // data, and the count becomes null instead of a guess.
                if (!((identifyDeviceResponse.CommandSetSupported2 & CommandSetsSupported2.AlwaysPresent) == CommandSetsSupported2.AlwaysPresent))
                    return null;
                if ((identifyDeviceResponse.CommandSetSupported2 & CommandSetsSupported2.NeverPresent) == CommandSetsSupported2.NeverPresent)
                    return null;

                if (!((identifyDeviceResponse.CommandSetSupported2 & CommandSetsSupported2._48BitAddress) == CommandSetsSupported2._48BitAddress))
                {
                    // Without 48-bit addressing, the count must fit in 28 bits, so any value above
                    // 0x0FFFFFFF (268,435,455 sectors) is treated as unusable, and the property
                    // returns null rather than a count the device could not address.
                    if (identifyDeviceResponse.MaximumLogicalSectors > 0x0FFFFFFFu)
                        return null;

                    return identifyDeviceResponse.MaximumLogicalSectors;
                }

                // With 48-bit addressing, the extended count is used only when its own valid flag
                // is set. Otherwise the code falls back to the user addressable sector count, so
                // the order of these two checks decides which field wins.
                if (!((identifyDeviceResponse.AdditionalSupported & AdditionalSupportedFlags.ExtendedUserAddressableSectorsValid) == AdditionalSupportedFlags.ExtendedUserAddressableSectorsValid))
                    return identifyDeviceResponse.NumberOfUserAddressableSectors;
                return identifyDeviceResponse.ExtendedUserAddressableSectors;

            }
        }

        /// <summary>
        /// Gets the physical sector size of the device in bytes.
        /// </summary>
        public uint PhysicalSectorSize
        {
            get
            {
                ACS_IDENTIFY_DEVICE identify = this.Native;
                // If the flag word fails its validity bits, the physical size falls back to 512
                // bytes, the same default the logical size uses.
                if (!((identify.LogicalSectorsPerPhysicalSectorFlags & LogicalSectorsPerPhysicalSectorFlags.AlwaysSet) == LogicalSectorsPerPhysicalSectorFlags.AlwaysSet))
                    return 512;
                if ((identify.LogicalSectorsPerPhysicalSectorFlags & LogicalSectorsPerPhysicalSectorFlags.NeverSet) == LogicalSectorsPerPhysicalSectorFlags.NeverSet)
                    return 512;
                // The physical size is built on SectorSize, so the two getters share the same
                // validity rules. The result is SectorSize multiplied by the reported
                // per-physical-sector field as it stands.
                if ((identify.LogicalSectorsPerPhysicalSectorFlags & LogicalSectorsPerPhysicalSectorFlags.DeviceHasMultipleLogicalSectorsPerPhysicalSector) == LogicalSectorsPerPhysicalSectorFlags.DeviceHasMultipleLogicalSectorsPerPhysicalSector)
                    return SectorSize * (uint)identify.LogicalSectorsPerPhysicalSector;
                return 512;
            }
        }

        /// <summary>
        /// Gets the sector size of the device in bytes.
        /// </summary>
        public uint SectorSize
        {
            get
            {
                ACS_IDENTIFY_DEVICE identify = this.Native;
                // The same validity test as for the physical size: if the always-set bit is
                // missing or the never-set bit is present, the flag word is ignored and 512 bytes
                // is assumed.
                if (!((identify.LogicalSectorsPerPhysicalSectorFlags & LogicalSectorsPerPhysicalSectorFlags.AlwaysSet) == LogicalSectorsPerPhysicalSectorFlags.AlwaysSet))
                    return 512;
                if ((identify.LogicalSectorsPerPhysicalSectorFlags & LogicalSectorsPerPhysicalSectorFlags.NeverSet) == LogicalSectorsPerPhysicalSectorFlags.NeverSet)
                    return 512;
                // The word count is multiplied by 2 because each word is two bytes. For example,
                // 2048 words per logical sector gives 4096 bytes. Any other case keeps the
                // 512-byte default.
                if ((identify.LogicalSectorsPerPhysicalSectorFlags & LogicalSectorsPerPhysicalSectorFlags.DeviceLogicalSectorLongerThan256Words) == LogicalSectorsPerPhysicalSectorFlags.DeviceLogicalSectorLongerThan256Words)
                    return identify.WordsPerLogicalSector * 2;
                return 512;
            }
        }

        /// <summary>
        /// Gets the size of the device in bytes, if available.
        /// </summary>
        public ulong? Size
        {
            get
            {
                // A null count means the size cannot be known, so it is passed on as null rather
                // than reported as zero.
                ulong? count = this.SectorCount;
                if (!count.HasValue)
                    return null;
                // The size is the sector count times the logical sector size. For example,
                // 1,953,525,168 sectors of 512 bytes gives 1,000,204,886,016 bytes. The
                // multiplication is unchecked ulong arithmetic, so it follows C#'s default
                // wrap-around rules.
                return count * this.SectorSize;
            }
        }

        /// <summary>
        /// Represents the result of a TRIM support query.
        /// </summary>
        public struct TrimSupportResult
        {
            /// <summary>
            /// Gets a value indicating whether TRIM is supported on the device.
            /// </summary>
            public bool IsSupported;

            /// <summary>
            /// Gets the total number of 512-byte blocks that can be TRIMmed in a single command, if supported.
            /// </summary>
            public int? Maximum512ByteBlocksPerCommand;

            /// <summary>
            /// Returns a string that represents the current object.
            /// </summary>
            public override string ToString()
            {
                // A null block limit appears as empty text in this string.
                return $"IsSupported: {this.IsSupported}, Maximum512ByteBlocksPerCommand: {this.Maximum512ByteBlocksPerCommand}";
            }
        }

        /// <summary>
        /// Describes whether a device is SATA or PATA.
        /// </summary>
        public enum SataCompliances : int
        {
            /// <summary>
            /// Zero is the default, so an uninitialised value reads as indeterminate.
            /// </summary>
            Indeterminate = 0,
            Pata = 1,
            Sata = 2,
        }

        /// <summary>
        /// Gets the TRIM support information for the device, including whether TRIM is supported and the maximum number of 512-byte blocks that can be TRIMmed in a single command.
        /// </summary>
        public TrimSupportResult TrimSupport
        {
            get
            {
                // TRIM counts as supported whenever its flag is set. The block limit is added only
                // when the reported maximum is above zero, and a zero limit gives null.
                if (this.Native.DataSetManagement.IsFlagSet(DataSetManagementSupport.Trim))
                {
                    if (this.Native.Maximum512ByteBlocksPerDataSetManagement > 0)
                    {
                        return new TrimSupportResult()
                        {
                            IsSupported = true,
                            Maximum512ByteBlocksPerCommand = (int)this.Native.Maximum512ByteBlocksPerDataSetManagement
                        };
                    }

                    return new TrimSupportResult()
                    {
                        IsSupported = true,
                        Maximum512ByteBlocksPerCommand = null
                    };
                }

                return new TrimSupportResult()
                {
                    IsSupported = false,
                    Maximum512ByteBlocksPerCommand = null
                };
            }
        }

        /// <summary>
        /// Gets a value indicating whether power management is supported on the device.
        /// </summary>
        public bool IsPowerManagementSupported
        {
            // Power management support comes from the first supported command-set word alone.
            get => (this.Native.CommandSetSupported1 & CommandSets1.MandatoryPowerManagement) == CommandSets1.MandatoryPowerManagement;
        }

        /// <summary>
        /// Gets a value indicating whether automatic acoustic management is supported on the device.
        /// </summary>
        public bool IsAutomaticAcousticManagementSupported
        {
            get => (this.Native.CommandSetSupported2 & CommandSetsSupported2.AutomaticAcousticManagement) == CommandSetsSupported2.AutomaticAcousticManagement;
        }

        /// <summary>
        /// Gets a value indicating whether automatic acoustic management is enabled on the device.
        /// </summary>
        public bool IsAutomaticAcousticManagementEnabled
        {
            // The enabled state is read from the enabled word, separately from the supported word,
            // so a feature can show as supported but not enabled.
            get => (this.Native.CommandSetEnabled2 & CommandSetsEnabled2.AutomaticAcousticManagement) == CommandSetsEnabled2.AutomaticAcousticManagement;
        }

        /// <summary>
        /// Gets a value indicating whether advanced power management is supported on the device.
        /// </summary>
        public bool IsAdvancedPowerManagementSupported
        {
            get => (this.Native.CommandSetSupported2 & CommandSetsSupported2.AdvancedPowerManagement) == CommandSetsSupported2.AdvancedPowerManagement;
        }

        /// <summary>
        /// Gets a value indicating whether advanced power management is enabled on the device.
        /// </summary>
        public bool IsAdvancedPowerManagementEnabled
        {
            get => (this.Native.CommandSetEnabled2 & CommandSetsEnabled2.AdvancedPowerManagement) == CommandSetsEnabled2.AdvancedPowerManagement;
        }

        /// <summary>
        /// Gets a value indicating whether support for standby is supported on the device.
        /// </summary>
        public bool IsStandardStandByTimer
        {
            // This reflects the standby timer values bit in the first capabilities word.
            get => (this.Native.Capabilities1 & CapabilityFlags1.StandbyTimerValuesSupported) == CapabilityFlags1.StandbyTimerValuesSupported;
        }

        /// <summary>
        /// Gets a value indicating whether support for Idle Immediate w/ Unload is supported on the device.
        /// </summary>
        public bool IsIdleImmediateWithUnloadSupported
        {
            // The value is read from the third enabled command-set word.
            get => (this.Native.CommandSetEnabled3 & CommandSets3.IdleImmediateWithUnload) == CommandSets3.IdleImmediateWithUnload;
        }

        /// <summary>
        /// Gets a value indicating whether Smart is supported on the device.
        /// </summary>
        public bool IsSmartSupported
        {
            get => (this.Native.CommandSetSupported1 & CommandSets1.Smart) == CommandSets1.Smart;
        }

        /// <summary>
        /// Gets a value indicating whether Smart is enabled on the device.
        /// </summary>
        public bool IsSmartEnabled
        {
            // The enabled state comes from the first enabled word and uses the same flag as the
            // supported check above.
            get => (this.Native.CommandSetEnabled1 & CommandSets1.Smart) == CommandSets1.Smart;
        }
    }
}
