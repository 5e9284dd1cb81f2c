/*
 * Turns the stored records for one block device into ready-made lists of labelled rows for
 * display. Each public property takes the store's lock context and returns nothing, or an empty
 * list, if the device is no longer in the store. It then reads the ATA identify data, the NVMe
 * controller identify data, the SMART health and meanings records or the device id, and builds
 * each row through one of the two DiskAttribute.Create factories. The text factory makes "title:
 * value" rows, and the boolean factory makes rows whose Status is Yes or No with an optional
 * description. The constructor pairs each property name with the item or with related store types
 * through base-class registration calls.
 */
using CyriLio.Acs;
using CyriLio.Info.Acs;
using CyriLio.Info.Nvme;
using static CyriLio.Smart;
using BelviRo;
using BelviRo.DataInfo;
using BelviRo.Extensions;
using BelviRo.Info;
using BelviRo.OmniStore;
using TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Extensions.Info.DiskScanner.OnDeviceHealth;
using TeldeTo.Cloud.Comm.Info.DiskScanner;
using TeldeTo.Cloud.Comm.Info.DiskScanner.OnDeviceHealth;
using TeldeTo.Cloud.ClientLibrary.Service.DeviceIds;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using System.Text;

namespace TeldeTo.Cloud.Comm.DataInfo.DiskScanner;

/// <summary>
/// Detail view over a single BlockDeviceInfo. Item and Store come from the generic base class, and
/// every property here reads them only inside Store.UsingLockContext(). Properties return a new
/// list or object on each read and keep no cached state between reads.
/// </summary>
public class BlockDeviceDetailsDataInfo : BaseSpecificItemDataInfo<BlockDeviceInfo>
{
    /// <summary>
    /// Tooltip shared by every row that OrganizationallyUniqueIdentifier builds, whether the
    /// manufacturer lookup succeeds or not.
    /// </summary>
    const string _ouiDescription = "The Organizationally Unique Identifier (OUI) is a 24-bit code assigned by the IEEE to identify the device manufacturer.";
    /// <summary>
    /// Tooltip for the WorldWideName row, with CR/LF pairs between paragraphs so the UI shows them
    /// as separate blocks.
    /// </summary>
    const string _wwnDescription = "The World Wide Name (WWN) is a globally unique 64-bit identifier for the storage device.\r\n\r\nThe WWN ensures the drive can be uniquely identified across systems and fabrics. It includes the manufacturer's IEEE-assigned Organizationally Unique Identifier (OUI) and a unique vendor-specific extension.\r\n\r\nThe OUI is a 24-bit code assigned by the IEEE to identify the device manufacturer. It ensures that hardware identifiers, such as World Wide Names (WWN), remain globally unique.";

    /// <summary>
    /// Key for this device row. If the item has left the store, it returns a fresh random GUID on
    /// every read, so two reads of a removed item never match each other or any earlier key.
    /// </summary>
    public string PersistentKey
    {
        get
        {
            // The using block holds the store lock across the membership check and the key read,
            // so the item cannot be removed between the two.
            using (Store.UsingLockContext())
            {
                if (!Store.IsInStore(Item))
                    return Guid.NewGuid().ToString();

                return Item.GetPersistentKey();
            }
        }
    }

    /// <summary>
    /// General facts about the device, in a fixed order: path, ephemeral flag, bus, size, sector
    /// count, sector geometry, rotation, model, serial, firmware, signatures, then the
    /// seek-penalty, removable and cloud flags. It returns an empty list unless the item is in the
    /// store, has a ControllerInfo parent, a global SettingsInfo exists, the item yields a device
    /// id, and a BlockDeviceSettingsInfo is attached to the item.
    /// </summary>
    public IEnumerable<DiskAttribute> Overview
    {
        get
        {
            using (Store.UsingLockContext())
            {
                var results = new List<DiskAttribute>();
                if (!Store.IsInStore(Item))
                    return results;

                // The parent lookup goes through Main.Store rather than the instance Store, and
                // passes false as its second argument.
                if (Main.Store.GetParent<ControllerInfo>(Item, false) == null)
                    return results;

                if (Store.GetFirstObject<SettingsInfo>() == null)
                    return results;

                // The device id supplies size, model, serial, signatures and the ephemeral flag.
                // Without it, no row can be built, so the list stays empty.
                var deviceId = Item.GetDeviceId(Store);
                if (deviceId == null)
                    return results;

                if (Store.GetFirstObject<BlockDeviceSettingsInfo>(Item) == null)
                    return results;

                // Either identify block may be null. Later steps prefer ATA data, fall back to
                // NVMe data for firmware, and fall back to Item.LogicalBlockSize for sector size.
                var ata = Item.GetAcsIdentifyDevice();
                var nvme = Item.GetNvmeControllerIdentify();

                // An empty or null Id sets falseCondition, so the row reads "Device path: ?"
                // because the text factory turns a null falseValue into "?".
                results.Add(DiskAttribute.Create("Device path", Item.Id, string.IsNullOrEmpty(Item.Id)));
                // The ephemeral row appears only when the flag is true. Through the boolean
                // factory it then gets Status Yes, and its Description stays null because value is
                // null.
                if (deviceId.Ephemeral)
                {
                    results.Add(DiskAttribute.Create(deviceId.Ephemeral, falseValue: null, falseValueCondition: null, title: "Ephemeral device", toolTipText: "This device is ephemeral. It does not expose enough information to identify it uniquely."));
                }

                // Devices whose bus type is Other get no bus row at all.
                if (Item.BusType != BlockDeviceInfo.BusTypes.Other)
                {
                    string busSubText = null;

                    // Only USB devices get a subtext, and only when a vendor id is known. Which
                    // ids are appended depends on which of ProductId and Revision are null.
                    if (Item.BusType == BlockDeviceInfo.BusTypes.Usb)
                    {
                        if (Item.UsbHardwareIds != null && Item.UsbHardwareIds.VendorId != null)
                        {
                            // Vendor alone is shown when both product and revision are missing.
                            // Vendor plus product is shown when only revision is missing.
                            // Otherwise all three are interpolated, so a null ProductId with a
                            // known Revision prints an empty product after "0x".
                            if (Item.UsbHardwareIds.ProductId == null && Item.UsbHardwareIds.Revision == null)
                                busSubText = "Vendor: 0x" + Item.UsbHardwareIds.VendorId;
                            else if (Item.UsbHardwareIds.Revision == null)
                                busSubText = "Vendor: 0x" + Item.UsbHardwareIds.VendorId + ", Product: 0x" + Item.UsbHardwareIds.ProductId;
                            else
                                busSubText = $"Vendor: 0x{Item.UsbHardwareIds.VendorId}, Product: 0x{Item.UsbHardwareIds.ProductId}, Revision: 0x{Item.UsbHardwareIds.Revision}";
                        }
                    }
                    // busSubText is still null for non-USB buses, and the text factory turns that
                    // into an empty description.
                    results.Add(DiskAttribute.Create("Bus type", Item.BusType.ToHumanString(), description: busSubText));
                }

                // The title carries the human-readable size, and the description carries the exact
                // byte count with group separators, for example "500,107,862,016 Bytes".
                results.Add(DiskAttribute.Create("Size", deviceId.Size.ToHumanSize(), description: $"{deviceId.Size:#,0} Bytes"));
                // Integer division of size by the logical block size. The guard keeps a zero block
                // size from dividing by zero. For example, 500,107,862,016 / 512 = 976,773,168,
                // and any partial last sector is dropped.
                var logicalSectorCount = 0ul;
                if (deviceId.Size > 0 && Item.LogicalBlockSize > 0)
                    logicalSectorCount = deviceId.Size / Item.LogicalBlockSize;

                // A zero count, from an unknown size or block size, leaves the row out rather than
                // printing 0.
                if (logicalSectorCount > 0)
                    results.Add(DiskAttribute.Create("Logical sector count", logicalSectorCount.ToString("#,0")));

                // Sector geometry is taken from the ATA identify words. Both sizes start at 512
                // bytes with no offset, and those defaults stand whenever the flags word fails its
                // validity check.
                if (ata != null)
                {
                    ulong physicalSectorSize = 512ul;
                    ulong logicalSectorSize = 512ul;
                    ulong logicalSectorOffset = 0ul;

                    // The flags word counts as valid only when every AlwaysSet bit is set and
                    // every NeverSet bit is clear. Otherwise the device is treated as plain
                    // 512-byte sectors.
                    if ((ata.Native.LogicalSectorsPerPhysicalSectorFlags & CyriLio.Acs.Native.LogicalSectorsPerPhysicalSectorFlags.AlwaysSet) == CyriLio.Acs.Native.LogicalSectorsPerPhysicalSectorFlags.AlwaysSet
                        && (ata.Native.LogicalSectorsPerPhysicalSectorFlags & CyriLio.Acs.Native.LogicalSectorsPerPhysicalSectorFlags.NeverSet) == 0)
                    {
                        // Words are two bytes each. A device reporting 2048 words per logical
                        // sector therefore has 4096-byte logical sectors. Without this flag, the
                        // logical size stays 512.
                        if ((ata.Native.LogicalSectorsPerPhysicalSectorFlags & CyriLio.Acs.Native.LogicalSectorsPerPhysicalSectorFlags.DeviceLogicalSectorLongerThan256Words) == CyriLio.Acs.Native.LogicalSectorsPerPhysicalSectorFlags.DeviceLogicalSectorLongerThan256Words)
                            logicalSectorSize = ata.Native.WordsPerLogicalSector * 2u;

                        // The physical size is derived from the logical size, so this step must
                        // follow the logical-size step above.
                        if ((ata.Native.LogicalSectorsPerPhysicalSectorFlags & CyriLio.Acs.Native.LogicalSectorsPerPhysicalSectorFlags.DeviceHasMultipleLogicalSectorsPerPhysicalSector) == CyriLio.Acs.Native.LogicalSectorsPerPhysicalSectorFlags.DeviceHasMultipleLogicalSectorsPerPhysicalSector)
                        {
                            // The count field is multiplied directly. With 512-byte logical
                            // sectors and a count of 8, the physical sector is 4096 bytes.
                            physicalSectorSize = logicalSectorSize * (ulong)ata.Native.LogicalSectorsPerPhysicalSector;
                            // The alignment offset is read only when there are several logical
                            // sectors per physical one. In every other case it stays 0.
                            logicalSectorOffset = ata.Native.AlignmentOfLogicalBlocksWithinLargerPhysicalBlocksValue;
                        }
                        else
                            physicalSectorSize = logicalSectorSize;
                    }

                    // When the sizes differ, the code adds separate physical and logical rows.
                    // When they match, it adds a single "Sector size" row.
                    if (logicalSectorSize != physicalSectorSize)
                    {
                        string offsetText = "";
                        // The offset suffix appears only for a non-zero alignment, for example
                        // "512 bytes (offset by 1)".
                        if (logicalSectorOffset > 0)
                            offsetText = $" (offset by {logicalSectorOffset})";
                        
                        // Only the exact pair of 4096 physical and 512 logical gets the 512e
                        // label. Other mismatched pairs get an empty description.
                        var busSubText = (physicalSectorSize == 4096 && logicalSectorSize == 512) ? "Advanced Format (512e)" : null;
                        results.Add(DiskAttribute.Create("Physical sector size", $"{physicalSectorSize} bytes"));
                        results.Add(DiskAttribute.Create("Logical sector size", $"{logicalSectorSize} bytes{offsetText}", description: busSubText));
                    }
                    else
                    {
                        // Equal sizes of 4096 are labelled 4Kn. Equal sizes of 512 get no label.
                        var busSubText = (physicalSectorSize == 4096) ? "Advanced Format (4Kn)" : null;
                        results.Add(DiskAttribute.Create("Sector size", $"{physicalSectorSize} bytes", description: busSubText));
                    }
                }
                else if (Item.LogicalBlockSize > 0)
                    results.Add(DiskAttribute.Create("Logical sector size", $"{Item.LogicalBlockSize:#,0} bytes"));

                // Rotation is listed here only when the drive reports an RPM figure, for example
                // "7,200 RPM". Non-rotating and unreported media get no row in this list.
                if (ata != null && ata.Native.NominalRotationRate == CyriLio.Acs.Native.NominalMediaRotationRateFlags.ReportedInRpm)
                    results.Add(DiskAttribute.Create("Rotation speed", ata.Native.NominalRotationRateValue.ToString("#,0") + " RPM"));

                // An empty model shows "Model: ?".
                results.Add(DiskAttribute.Create("Model", deviceId.Model, string.IsNullOrEmpty(deviceId.Model)));

                // The description is the confidence enum's text plus " confidence". When the
                // serial is empty, falseCondition makes the factory drop that description and show
                // "?".
                results.Add(DiskAttribute.Create("Serial number", deviceId.SerialNumber, string.IsNullOrEmpty(deviceId.SerialNumber), description: $"{deviceId.SerialNumberConfidence} confidence"));
                // Firmware rows are skipped for cloud drives. For other drives, ATA data wins over
                // NVMe data when both exist.
                if (!Item.IsCloudDrive)
                {
                    if (ata != null)
                    {
                        // subStr is empty here, so the status expression below always picks
                        // Statuses.None and the description is blank.
                        var subStr = "";

                        // The firmware string is trimmed for display, but the empty check runs on
                        // the untrimmed value, so a string of only spaces passes the check and
                        // shows as an empty value.
                        results.Add(DiskAttribute.Create("Firmware", ata.Native.Firmware?.Trim() ?? "", string.IsNullOrEmpty(ata.Native.Firmware), description: subStr, status: string.IsNullOrEmpty(subStr) ? DiskAttribute.Statuses.None : DiskAttribute.Statuses.Cloud));
                    }
                    else if (nvme != null)
                    {
                        // A null NVMe firmware revision sets falseCondition, and the row reads
                        // "Firmware: ?".
                        results.Add(DiskAttribute.Create("Firmware", nvme.FirmwareRevision?.Trim(), string.IsNullOrEmpty(nvme.FirmwareRevision)));
                    }
                }

                // cm returns null for uniqueness levels it does not name, and the text factory
                // turns that into an empty description. A whitespace-only signature counts as
                // missing.
                results.Add(DiskAttribute.Create("Signature", deviceId.Signature, string.IsNullOrWhiteSpace(deviceId.Signature), description: cm(deviceId.SignatureUniqueness)));
                // One row per file system signature, in the order the device id enumerates them.
                // All rows share the same title.
                foreach (var fsSig in deviceId.FileSystemSignatures)
                {
                    results.Add(DiskAttribute.Create("File system signature", fsSig.Signature, string.IsNullOrWhiteSpace(fsSig.Signature), description: cm(fsSig.SignatureUniqueness)));
                }

                // The three trailing flags use the boolean factory with no value, so they carry
                // only a Yes or No status and a tooltip, never a description.
                results.Add(DiskAttribute.Create(Item.IncursSeekPenalty, falseValue: null, falseValueCondition: null, title: "Seek penalty", toolTipText: "Solid-state drives (SSDs) and RAM disks do not incur a seek penalty, while hard drives (HDDs) do."));

                results.Add(DiskAttribute.Create(Item.IsRemovable, falseValue: null, falseValueCondition: null, title: "Removable", toolTipText: "A removable disk is a storage device that can be safely removed without shutting down the system, or one that uses removable media."));
                results.Add(DiskAttribute.Create(Item.IsCloudDrive, falseValue: null, falseValueCondition: null, title: "Cloud drive", toolTipText: "A cloud drive is a virtualized storage disk that stores data at a software-defined location, typically in the cloud."));

                return results;
            }
        }
    }

    /// <summary>
    /// Cloud-sourced ratings for the drive: warranty, MTBF, design life, rated writes, endurance,
    /// failure rate, maximum temperature and load cycles. Each row appears only when its value is
    /// present, and every row has Status Cloud. The list is empty for cloud drives, without a
    /// global SettingsInfo, or without SMART health and meanings records.
    /// </summary>
    public IEnumerable<DiskAttribute> Reliability
    {
        get
        {
            using (Store.UsingLockContext())
            {
                var results = new List<DiskAttribute>();
                if (!Store.IsInStore(Item))
                    return results;

                if (Item.IsCloudDrive)
                    return results;

                if (Store.GetFirstObject<SettingsInfo>() == null)
                    return results;

                // The meanings record hangs off the health record, not off the item, so both
                // lookups must succeed in this order.
                var health = Store.GetFirstObject<SmartHealthInfo>(Item);
                if (health == null) return results;
                var meanings = Store.GetFirstObject<SmartMeaningsInfo>(health);
                if (meanings == null) return results;

                // Warranty
                if (meanings.WarrantyMonths.HasValue)
                    results.Add(DiskAttribute.Create("Warranty", $"{meanings.WarrantyMonths.Value} months", status: DiskAttribute.Statuses.Cloud));

                // Reliability
                if (meanings.MtbfHours.HasValue)
                    results.Add(DiskAttribute.Create("Mean Time Between Failures (MTBF / MTTF)", $"{meanings.MtbfHours.Value:#,0} hours", status: DiskAttribute.Statuses.Cloud));

                // Design life in months, shown as given with no unit conversion.
                if (meanings.CdlMonths.HasValue)
                    results.Add(DiskAttribute.Create("Component Design Life (CDL)", $"{meanings.CdlMonths.Value} months", status: DiskAttribute.Statuses.Cloud));

                // The rating is in decimal gigabytes per day, so it is multiplied by 10^9 before
                // human formatting. For example, 100 becomes 100,000,000,000 bytes per day.
                if (meanings.CdlGbPerDay.HasValue)
                    results.Add(DiskAttribute.Create("Rated for", ((ulong)meanings.CdlGbPerDay.Value * 1_000 * 1_000 * 1_000).ToHumanSize() + "/day of host writes", status: DiskAttribute.Statuses.Cloud));

                // Endurance needs both the daily rating and the design life, so it is nested under
                // both checks.
                if (meanings.CdlGbPerDay.HasValue)
                {
                    if (meanings.CdlMonths.HasValue)
                    {
                        // Months are converted to days using the mean year of 365.242 days and
                        // rounded up. For example, 60 months gives 5 × 365.242 = 1826.21, which
                        // becomes 1827 days.
                        var cdlDays = (long)Math.Ceiling(meanings.CdlMonths.Value / 12.0 * 365.242);
                        // Total gigabytes over the design life. For example, 100 GB/day × 1827
                        // days = 182,700 GB, which is then scaled by 10^9 to bytes and paired with
                        // an approximate text for 1827 days.
                        var cdlGb = meanings.CdlGbPerDay.Value * cdlDays;
                        results.Add(DiskAttribute.Create("Endurance", ((ulong)cdlGb * 1_000 * 1_000 * 1_000).ToHumanSize() + " of writes over " + TimeSpan.FromDays(cdlDays).ToHumanTimespan(BelviRo.Extensions.Str.TimespanForms.Approximate), status: DiskAttribute.Statuses.Cloud));
                    }
                }

                // A published AFR wins. Without one, AFR is derived from MTBF as 8760 hours per
                // year divided by MTBF, as a percentage. For example, an MTBF of 1,000,000 hours
                // gives 0.876 %, shown as "0.876 % (calculated)".
                if (meanings.Afr.HasValue)
                    results.Add(DiskAttribute.Create("Annualized Failure Rate (AFR)", $"{meanings.Afr.Value:0.000} % (published)", status: DiskAttribute.Statuses.Cloud));
                else if (meanings.MtbfHours.HasValue)
                    results.Add(DiskAttribute.Create("Annualized Failure Rate (AFR)", $"{(8760.0 / (double)meanings.MtbfHours.Value * 100):0.000} % (calculated)", description: "Calculated based on the MTBF / MTTF, assuming a 24x7 duty cycle.", status: DiskAttribute.Statuses.Cloud));

                // Operational
                if (meanings.MaximumOperatingTemperatureC.HasValue)
                    results.Add(DiskAttribute.Create("Maximum operating temperature", ((double)meanings.MaximumOperatingTemperatureC.Value).ToTemperatureText(), status: DiskAttribute.Statuses.Cloud));

                // Load/unload cycles are shown with group separators, and no row is added when the
                // value is absent.
                if (meanings.MaximumLoadUnloadCycles.HasValue)
                    results.Add(DiskAttribute.Create("Maximum load/unload cycles", $"{meanings.MaximumLoadUnloadCycles.Value:#,0}", status: DiskAttribute.Statuses.Cloud));

                return results;
            }
        }
    }

    /// <summary>
    /// One display row. For text rows, Title holds the whole "label: value" string. For yes/no
    /// rows, Title holds only the label, the Description holds the value, and Status holds the
    /// verdict.
    /// </summary>
    public class DiskAttribute
    {
        /// <summary>
        /// The factories in this class set None or Cloud for text rows, and Yes or No for boolean
        /// rows.
        /// </summary>
        public enum Statuses
        {
            None,
            Information,
            Yes,
            No,
            Cloud
        }

        public string Title { get; set; }
        public string Description { get; set; }
        public Statuses Status { get; set; }
        public string ToolTip { get; set; }

        /// <summary>
        /// Text-row factory. A null value becomes "", a null falseValue becomes "?", and a null
        /// description becomes "". For example, Create("Number of namespaces", "0", true,
        /// falseValue: "Not supported") yields the Title "Number of namespaces: Not supported".
        /// </summary>
        public static DiskAttribute Create(string title, string value, bool falseCondition = false, object falseValue = null, string description = null, Statuses status = Statuses.None, string toolTipText = null)
        {
            if (value == null)
                value = "";
            if (falseValue == null)
                falseValue = "?";
            if (description == null)
                description = "";

            var attribute = new DiskAttribute();
            // When falseCondition is true, the title shows falseValue, and Description is left
            // unset, so any description passed in is dropped.
            if (falseCondition)
            {
                attribute.Title = title + ": " + falseValue;
            }
            else
            {
                attribute.Title = title + ": " + value;
                attribute.Description = description;
            }
            // Status and tooltip are copied in both branches, so a failed value still keeps its
            // Cloud status and its tooltip.
            attribute.Status = status;
            attribute.ToolTip = toolTipText;
            return attribute;
        }

        /// <summary>
        /// Yes/no-row factory. Status is Yes or No from condition, and Title is the bare label.
        /// When no description should appear, Description stays null rather than "".
        /// </summary>
        public static DiskAttribute Create(bool condition, object value = null, bool? falseValueCondition = null, object falseValue = null, string title = null, string toolTipText = null)
        {
            var attribute = new DiskAttribute();
            attribute.Status = condition ? Statuses.Yes : Statuses.No;
            attribute.Title = title;

            // An explicit falseValueCondition decides which object is shown. When it is absent, a
            // false condition shows falseValue. For example, Create(false, falseValue: "Not
            // reported", title: "Rotation speed") gives Status No and Description "Not reported",
            // while Create(true, "Using: UDMA") gives Status Yes and Description "Using: UDMA".
            var shown = (falseValueCondition ?? !condition) ? falseValue : value;
            // A null shown object leaves Description null. This is how the flag-only rows end up
            // with no description.
            if (shown != null)
                attribute.Description = shown.ToString();

            attribute.ToolTip = toolTipText;
            return attribute;
        }
    }

    /// <summary>
    /// Summary of the host interface used for the port badge, built fresh by the Port property.
    /// </summary>
    [Serializable]
    public class PortInfo
    {
        /// <summary>
        /// Indeterminate covers ATA devices whose compliance is neither SATA nor PATA.
        /// </summary>
        public enum PortTypes
        {
            Indeterminate,
            PATA,
            SATA,
            NVMe
        }

        public PortTypes PortType { get; set; }
        public string Caption { get; set; }
        public string ToolTip { get; set; }
        public DiskAttribute Trim { get; set; }
    }

    /// <summary>
    /// The port summary is null when the item is gone, is a cloud drive, or has neither ATA nor
    /// NVMe identify data. ATA data is checked first, so a device with both kinds of data is
    /// described from its ATA data.
    /// </summary>
    public PortInfo Port
    {
        get
        {
            using (Store.UsingLockContext())
            {
                if (!Store.IsInStore(Item))
                    return null;

                if (Item.IsCloudDrive)
                    return null;

                PortInfo result = new PortInfo();
                var ata = Item.GetAcsIdentifyDevice();

                var nvme = Item.GetNvmeControllerIdentify();

                if (ata != null)
                {
                    // The caption starts with the ATA major version text, and the compliance
                    // branches below append the link type and speed to it.
                    var version = ata.GetMajorVersionText();

                    if (ata.SataCompliance == IdentifyDeviceInfo.SataCompliances.Sata)
                    {
                        // SATA captions read "<major> - <spec>", with " (<speed>)" appended only
                        // when a speed text exists.
                        version += " - " + ata.GetSataSpecText();
                        var speed = ata.GetSataSpeedText();
                        if (!string.IsNullOrEmpty(speed))
                            version += " (" + speed + ")";

                        // An ATA device whose known transport is PCIe is badged as NVMe with a
                        // "PCIe" tooltip. Without a known transport, it is badged SATA.
                        if (ata.Native.TransportKnown
                            && ata.Native.TransportType == CyriLio.Acs.Native.TransportMajorTypes.PCIe)
                        {
                            result.PortType = PortInfo.PortTypes.NVMe;
                            result.ToolTip = "PCIe";
                        }
                        else
                            result.PortType = PortInfo.PortTypes.SATA;
                    }
                    else if (ata.SataCompliance == IdentifyDeviceInfo.SataCompliances.Pata)
                    {
                        // PATA captions follow the same pattern: "<major> - PATA", with the speed
                        // in parentheses when one is known.
                        version += " - PATA";
                        var speed = ata.GetPataSpeedText();
                        if (!string.IsNullOrEmpty(speed))
                            version += " (" + speed + ")";
                        result.PortType = PortInfo.PortTypes.PATA;
                    }
                    else
                    {
                        // An unrecognised compliance still returns a result, with only the major
                        // version as its caption.
                        result.PortType = PortInfo.PortTypes.Indeterminate;
                    }

                    result.Caption = version;

                    return result;
                }
                
                if (nvme != null)
                {
                    // The NVMe caption uses two spaces between "NVMe" and the version, and it is
                    // set only when a version exists. Otherwise Caption stays null while PortType
                    // and ToolTip are still set.
                    var version = nvme.Version;

                    result.PortType = PortInfo.PortTypes.NVMe;
                    result.ToolTip = "NVMe";
                    if (version != null)
                        result.Caption = $"NVMe  {version}";

                    return result;
                }
                
                return null;
            }
        }
    }

    /// <summary>
    /// Manufacturer row for NVMe controllers, built from their IEEE OUI. A lookup with a non-empty
    /// address gives Status Yes and a title of name and address. Any other result gives Status No
    /// with "Unidentified manufacturer". The row is null for ATA-only devices, cloud drives, or
    /// items no longer in the store.
    /// </summary>
    public DiskAttribute OrganizationallyUniqueIdentifier
    {
        get
        {
            using (Store.UsingLockContext())
            {
                if (!Store.IsInStore(Item))
                    return null;

                if (Item.IsCloudDrive)
                    return null;

                var nvme = Item.GetNvmeControllerIdentify();

                if (nvme != null)
                {
                    var oui = Oui.LookupOrganization(nvme.OrganizationUniqueIdentifier);
                    // A lookup result counts as identified only when it has an address. A match
                    // with a name but no address is treated like no match.
                    if (oui != null && !string.IsNullOrEmpty(oui.Address))
                    {
                        string busSubText;
                        // With a name, the title is two lines, name then address. Without one, it
                        // is the address alone. The description is the OUI in uppercase hex
                        // without padding, such as "OUI: 0x1A".
                        if (!string.IsNullOrEmpty(oui.Name))
                        {
                            busSubText = oui.Name + "\n" + oui.Address;
                            return DiskAttribute.Create(true, $"OUI: 0x{nvme.OrganizationUniqueIdentifier:X}", title: busSubText, toolTipText: _ouiDescription);
                        }
                        else
                        {
                            busSubText = oui.Address;
                            return DiskAttribute.Create(true, $"OUI: 0x{nvme.OrganizationUniqueIdentifier:X}", title: busSubText, toolTipText: _ouiDescription);
                        }
                    }
                    else
                    {
                        return DiskAttribute.Create(false, $"OUI: 0x{nvme.OrganizationUniqueIdentifier:X}", title: "Unidentified manufacturer", toolTipText: _ouiDescription);
                    }
                }

                return null;
            }
        }
    }

    /// <summary>
    /// World Wide Name row for ATA devices. It needs the 64-bit WWN feature to be both supported
    /// and enabled, and a non-zero value. It returns null in every other case, including NVMe-only
    /// devices.
    /// </summary>
    public DiskAttribute WorldWideName
    {
        get
        {
            using (Store.UsingLockContext())
            {
                if (!Store.IsInStore(Item))
                    return null;

                if (Item.IsCloudDrive)
                    return null;

                var ata = Item.GetAcsIdentifyDevice();

                if (ata != null)
                {
                    // Support and enablement live in two separate words. Both must carry the WWN
                    // bit, so a supported but disabled feature yields no row.
                    var wwname = (ata.Native.CommandSetSupported3 & CyriLio.Acs.Native.CommandSets3._64BitWorldWideName) == CyriLio.Acs.Native.CommandSets3._64BitWorldWideName;
                    var wwnameEnabled = (ata.Native.CommandSetEnabled3 & CyriLio.Acs.Native.CommandSets3._64BitWorldWideName) == CyriLio.Acs.Native.CommandSets3._64BitWorldWideName;

                    if (wwname && wwnameEnabled && ata.Native.WorldWideName.Value != 0)
                    {
                        // The manufacturer is looked up from the OUI part of the WWN itself.
                        // Unlike the NVMe OUI row, any non-null match counts, even one whose name
                        // or address is empty.
                        var oui = Oui.LookupOrganization(ata.Native.WorldWideName.OrganizationUniqueIdentifier);
                        if (oui != null)
                        {
                            string busSubText;
                            busSubText = oui.Name + "\n" + oui.Address; ;
                            // The description is "WWN: " followed by the WWN type's own text form,
                            // so its formatting comes from that type rather than from this code.
                            return DiskAttribute.Create(true, "WWN: " + ata.Native.WorldWideName, title: busSubText, toolTipText: _wwnDescription);
                        }
                        else
                            return DiskAttribute.Create(true, "WWN: " + ata.Native.WorldWideName, title: "Unidentified manufacturer", toolTipText: _wwnDescription);
                    }
                }

                return null;
            }
        }
    }

    /// <summary>
    /// ATA feature checklist as yes/no rows: LBA, DMA modes, NCQ, TRIM, rotation, acoustic and
    /// power management, idle unload, security, free fall and caching. It returns an empty list for
    /// cloud drives, missing items, or devices without ATA identify data.
    /// </summary>
    public IEnumerable<DiskAttribute> AcsCapabilities
    {
        get
        {
            using (Store.UsingLockContext())
            {
                var results = new List<DiskAttribute>();
                if (!Store.IsInStore(Item))
                    return results;

                if (Item.IsCloudDrive)
                    return results;

                var ata = Item.GetAcsIdentifyDevice();
                if (ata == null)
                    return results;

                var native = ata.Native;

                // Each feature test masks the word and compares the result with the mask, so a
                // multi-bit flag counts only when all of its bits are set.
                results.Add(DiskAttribute.Create((native.Capabilities1 & CyriLio.Acs.Native.CapabilityFlags1.LbaSupported) == CyriLio.Acs.Native.CapabilityFlags1.LbaSupported, falseValue: null, falseValueCondition: null, title: "LBA", toolTipText: null));
                // The "Using:" text is passed as value, so it appears only when DMA is supported.
                // An unsupported DMA row has no description.
                results.Add(DiskAttribute.Create((native.Capabilities1 & CyriLio.Acs.Native.CapabilityFlags1.DmaSupported) == CyriLio.Acs.Native.CapabilityFlags1.DmaSupported, "Using: " + ata.GetSelectedDmaModeText(), falseValueCondition: null, falseValue: null, title: "DMA", toolTipText: null));
                // Ultra DMA and multiword DMA count as supported when their mode-0 bit is set. The
                // description names the highest mode the ATA helper reports.
                results.Add(DiskAttribute.Create((native.UltraDma & CyriLio.Acs.Native.UltraDmaModes.UdmaMode0Supported) == CyriLio.Acs.Native.UltraDmaModes.UdmaMode0Supported, "Up to: " + ata.GetSupportedUltraDmaModeText(), falseValueCondition: null, falseValue: null, title: "Ultra DMA", toolTipText: null));
                results.Add(DiskAttribute.Create((native.MultiwordDma & CyriLio.Acs.Native.MultiwordDmaModes.MultiwordDma0Supported) == CyriLio.Acs.Native.MultiwordDmaModes.MultiwordDma0Supported, "Up to: " + ata.GetSupportedMultiwordDmaModeText(), falseValueCondition: null, falseValue: null, title: "Multiword DMA", toolTipText: null));
                // The NCQ rows require SataCapabilitiesKnown as well, so devices whose SATA
                // capability words are not valid show No.
                results.Add(DiskAttribute.Create(native.SataCapabilitiesKnown && (native.SataCapabilities & CyriLio.Acs.Native.SataCapabilityFlags.Ncq) == CyriLio.Acs.Native.SataCapabilityFlags.Ncq, "Queue depth: " + native.QueueDepth, falseValueCondition: null, falseValue: null, title: "NCQ", toolTipText: null));
                results.Add(DiskAttribute.Create(native.SataCapabilitiesKnown && (native.SataCapabilities2 & CyriLio.Acs.Native.SataCapability2Flags.NcqStreaming) == CyriLio.Acs.Native.SataCapability2Flags.NcqStreaming, falseValue: null, falseValueCondition: null, title: "NCQ streaming", toolTipText: null));
                results.Add(DiskAttribute.Create(native.SataCapabilitiesKnown && (native.SataCapabilities2 & CyriLio.Acs.Native.SataCapability2Flags.NcqQueueManagement) == CyriLio.Acs.Native.SataCapability2Flags.NcqQueueManagement, falseValue: null, falseValueCondition: null, title: "NCQ queue management", toolTipText: null));
                // The TRIM row's Status follows IsSupported. Because falseValueCondition is the
                // absence of a maximum, the "512B blocks: N" text appears only when the maximum
                // blocks per command is known.
                var trimResult = ata.TrimSupport;
                results.Add(DiskAttribute.Create(trimResult.IsSupported, "512B blocks: " + ((trimResult.Maximum512ByteBlocksPerCommand != null) ? trimResult.Maximum512ByteBlocksPerCommand.Value.ToString() : "?"), !trimResult.Maximum512ByteBlocksPerCommand.HasValue, title: "TRIM Supported", toolTipText: null));
                // Only the three recognised rotation codes add a row: non-rotating media shows Yes
                // "Non-rotating (SSD)", an RPM figure shows Yes with its value, and not-reported
                // shows No "Not reported". Any other code adds no rotation row.
                if (native.NominalRotationRate == CyriLio.Acs.Native.NominalMediaRotationRateFlags.NonRotatingMedia)
                    results.Add(DiskAttribute.Create(true, "Non-rotating (SSD)", falseValueCondition: null, falseValue: null, title: "Rotation speed", toolTipText: null));
                else if (native.NominalRotationRate == CyriLio.Acs.Native.NominalMediaRotationRateFlags.ReportedInRpm)
                    results.Add(DiskAttribute.Create(true, $"{native.NominalRotationRateValue:#,0} RPM", falseValueCondition: null, falseValue: null, title: "Rotation speed", toolTipText: null));
                else if (native.NominalRotationRate == CyriLio.Acs.Native.NominalMediaRotationRateFlags.NotReported)
                    results.Add(DiskAttribute.Create(false, falseValue: "Not reported", falseValueCondition: null, title: "Rotation speed", toolTipText: null));

                // The acoustic level text starts empty and stays empty for levels that the switch
                // does not name.
                String valueStr = "";
                switch (native.CurrentAcousticManagement)
                {
                    case CyriLio.Acs.Native.AutomaticAcousticManagementLevels.IntermediateAcousticManagementLevels:
                        valueStr = "Intermediate level";
                        break;

                    case CyriLio.Acs.Native.AutomaticAcousticManagementLevels.MinimumAcousticEmanationLevel:
                        valueStr = "Minimum emanation";
                        break;

                    case CyriLio.Acs.Native.AutomaticAcousticManagementLevels.MaximumPerformance:
                        valueStr = "Maximum performance";
                        break;
                }

                // When acoustic management is not enabled, the level text is replaced by "Off".
                // Status still follows the supported bit, so a drive that supports it but has it
                // disabled shows Yes with "Off".
                if ((native.CommandSetEnabled2 & CyriLio.Acs.Native.CommandSetsEnabled2.AutomaticAcousticManagement) != CyriLio.Acs.Native.CommandSetsEnabled2.AutomaticAcousticManagement)
                {
                    valueStr = "Off";
                }

                results.Add(DiskAttribute.Create((native.CommandSetSupported2 & CyriLio.Acs.Native.CommandSetsSupported2.AutomaticAcousticManagement) == CyriLio.Acs.Native.CommandSetsSupported2.AutomaticAcousticManagement, valueStr, falseValueCondition: null, falseValue: null, title: "Automatic Acoustic Management", toolTipText: null));
                valueStr = "";
                // The power management level is mapped the same way, and unlisted levels leave an
                // empty description.
                switch (native.AdvancedPowerManagement)
                {
                    case CyriLio.Acs.Native.AdvancedPowerManagementLevels.MaximumPerformance:
                        valueStr = "Maximum performance";
                        break;
                    case CyriLio.Acs.Native.AdvancedPowerManagementLevels.IntermediatePowerManagementLevelsWithStandby:
                        valueStr = "Intermediate level with Standby";
                        break;
                    case CyriLio.Acs.Native.AdvancedPowerManagementLevels.IntermediatePowerManagementLevelsWithoutStandby:
                        valueStr = "Intermediate Level with no Standby";
                        break;
                    case CyriLio.Acs.Native.AdvancedPowerManagementLevels.MinimumPowerConsumptionWithStandby:
                        valueStr = "Minimum level with standby";
                        break;
                    case CyriLio.Acs.Native.AdvancedPowerManagementLevels.MinimumPowerConsumptionWithoutStandby: valueStr = "Minimum level with no standby"; break;
                }

                // As with acoustic management, the enabled bit only changes the text to "Off", and
                // Status follows the supported bit.
                if ((native.CommandSetEnabled2 & CyriLio.Acs.Native.CommandSetsEnabled2.AdvancedPowerManagement) != CyriLio.Acs.Native.CommandSetsEnabled2.AdvancedPowerManagement)
                {
                    valueStr = "Off";
                }
                results.Add(DiskAttribute.Create((native.CommandSetSupported2 & CyriLio.Acs.Native.CommandSetsSupported2.AdvancedPowerManagement) == CyriLio.Acs.Native.CommandSetsSupported2.AdvancedPowerManagement, valueStr, falseValueCondition: null, falseValue: null, title: "Advanced Power Management", toolTipText: null));
                // Idle with unload is judged from the enabled word, not the supported word.
                results.Add(DiskAttribute.Create((native.CommandSetEnabled3 & CyriLio.Acs.Native.CommandSets3.IdleImmediateWithUnload) == CyriLio.Acs.Native.CommandSets3.IdleImmediateWithUnload, falseValue: null, falseValueCondition: null, title: "Idle and unload", toolTipText: null));
                // Security shows Yes only when the command set lists security mode and the status
                // word says security is supported. Its description reports whether security is
                // currently enabled.
                valueStr = (native.SecurityStatus & CyriLio.Acs.Native.SecurityStatusFlags.SecurityEnabled) == CyriLio.Acs.Native.SecurityStatusFlags.SecurityEnabled ? "Enabled" : "Disabled";
                results.Add(DiskAttribute.Create(((native.CommandSetSupported1 & CyriLio.Acs.Native.CommandSets1.SecurityMode) == CyriLio.Acs.Native.CommandSets1.SecurityMode) && ((native.SecurityStatus & CyriLio.Acs.Native.SecurityStatusFlags.SecuritySupported) == CyriLio.Acs.Native.SecurityStatusFlags.SecuritySupported), valueStr, falseValueCondition: null, falseValue: null, title: "Security", toolTipText: null));
                valueStr = "";
                // Free fall control counts only when it is both supported and enabled. A
                // sensitivity of 0 means the manufacturer's recommended level, and any other value
                // is shown as "Level N".
                bool freefallSupported = (((native.CommandSetEnabled4 & CyriLio.Acs.Native.CommandSets4.FreeFallControl) == CyriLio.Acs.Native.CommandSets4.FreeFallControl) && ((native.CommandSetSupported4 & CyriLio.Acs.Native.CommandSets4.FreeFallControl) == CyriLio.Acs.Native.CommandSets4.FreeFallControl));
                if (freefallSupported)
                {
                    if (native.FreeFallControlSensitivity == 0)
                        valueStr = "Manufacturer's recommended level";
                    else
                        valueStr = "Level " + native.FreeFallControlSensitivity + " (larger is more sensitive)";
                }
                // An empty text, when free fall is off, makes falseValueCondition true with a null
                // falseValue, so the row carries no description.
                results.Add(DiskAttribute.Create(freefallSupported, valueStr, String.IsNullOrEmpty(valueStr), title: "Free fall control", toolTipText: null));
                valueStr = "";
                // The NV cache size text is computed once and passed as the description of both
                // the look-ahead row and the write-cache row. When the NV cache feature is not
                // enabled, neither row gets a description.
                if ((native.NvCacheCapabilities & CyriLio.Acs.Native.NvCacheCapabilitiesFlags.NvCacheFeatureEnabled) == CyriLio.Acs.Native.NvCacheCapabilitiesFlags.NvCacheFeatureEnabled)
                {
                    valueStr = native.NvCacheSizeInLogicalBlocks + " logical blocks";
                }
                results.Add(DiskAttribute.Create((native.CommandSetEnabled1 & CyriLio.Acs.Native.CommandSets1.LookAhead) == CyriLio.Acs.Native.CommandSets1.LookAhead, valueStr, String.IsNullOrEmpty(valueStr), falseValue: null, title: "Read look ahead", toolTipText: null));
                results.Add(DiskAttribute.Create((native.CommandSetEnabled1 & CyriLio.Acs.Native.CommandSets1.WriteCache) == CyriLio.Acs.Native.CommandSets1.WriteCache, valueStr, String.IsNullOrEmpty(valueStr), falseValue: null, title: "Volatile write cache", toolTipText: null));

                return results;
            }
        }
    }

    /// <summary>
    /// SMART summary for ATA-style SMART data: an overall SMART row, the four self-test capability
    /// rows, and the offline scan row. It returns an empty list when the item is gone, is a cloud
    /// drive, or has no available SMART health record.
    /// </summary>
    public IEnumerable<DiskAttribute> Smart
    {
        get
        {
            using (Store.UsingLockContext())
            {
                var results = new List<DiskAttribute>();
                if (!Store.IsInStore(Item))
                    return results;

                if (Item.IsCloudDrive)
                    return results;

                SmartHealthInfo info = Store.GetFirstObject<SmartHealthInfo>(Item);
                if (info == null || !info.IsAvailable) return results;

                var ataId = Item.GetAcsIdentifyDevice();
                var enabledStr = "";
                // "Enabled" or "Disabled" comes from the ATA command set word. Without ATA
                // identify data, the text stays empty, but the SMART row is still added with
                // Status Yes.
                if (ataId != null)
                    enabledStr = (ataId.Native.CommandSetEnabled1 & CyriLio.Acs.Native.CommandSets1.Smart) == CyriLio.Acs.Native.CommandSets1.Smart ? "Enabled" : "Disabled";

                results.Add(DiskAttribute.Create(true, enabledStr, falseValue: null, falseValueCondition: null, title: "SMART", toolTipText: null));

                // Without native attribute data, only the overall SMART row is returned, because
                // every later row reads fields of this structure.
                SMART_ATTRIBUTE_DATA? data = info.GetAttributesNative();
                if (data == null) return results;

                // SMART caps
                bool selfTestsSupported = (data.Value.OfflineDataCollectionCapability & OfflineDataCollectionCapabilities.SelfTest) == OfflineDataCollectionCapabilities.SelfTest;
                bool extendedSelfTestsSupported = (data.Value.OfflineDataCollectionCapability & OfflineDataCollectionCapabilities.SelfTest) == OfflineDataCollectionCapabilities.SelfTest;
                bool conveyanceTestsSupported = (data.Value.OfflineDataCollectionCapability & OfflineDataCollectionCapabilities.ConveyanceSelfTest) == OfflineDataCollectionCapabilities.ConveyanceSelfTest;
                bool selectiveTestsSupported = (data.Value.OfflineDataCollectionCapability & OfflineDataCollectionCapabilities.SelectiveSelfTest) == OfflineDataCollectionCapabilities.SelectiveSelfTest;

                String valueStr = "";
                // The last self-test result is mapped to short text. Values that the switch does
                // not name leave an empty description on the short self-test row.
                switch (data.Value.SelfTestExecutionStatus)
                {
                    case SelfTestExecutionStatusValues.AbortedByHost:
                        valueStr = "Aborted";
                        break;

                    case SelfTestExecutionStatusValues.CompletedWithElectricalElementFailure:
                        valueStr = "Electrical element failure";
                        break;

                    case SelfTestExecutionStatusValues.CompletedWithReadElementFailure:
                        valueStr = "Read element failure";
                        break;

                    case SelfTestExecutionStatusValues.CompletedWithServoElementFailure:
                        valueStr = "Servo element failure";
                        break;

                    case SelfTestExecutionStatusValues.CompletedWithUnknownTestElementFailure:
                        valueStr = "Unknown element failure";
                        break;

                    case SelfTestExecutionStatusValues.CompletedWithTestElementFailureAndHandlingDamage:
                        valueStr = "Handling damage";
                        break;

                    case SelfTestExecutionStatusValues.FatalErrorTestAborted:
                        valueStr = "Fatal error, aborted";
                        break;

                    case SelfTestExecutionStatusValues.InProgress:
                        valueStr = "In progress";
                        break;

                    case SelfTestExecutionStatusValues.InterruptedWithHardwareSoftwareReset:
                        valueStr = "Hardware / software reset";
                        break;

                    case SelfTestExecutionStatusValues.PreviousCompletedNoErorrOrNoTestRun:
                        valueStr = "No error / no test run";
                        break;
                }

                // Only the short self-test row carries the execution status text. The other three
                // test rows show support alone.
                results.Add(DiskAttribute.Create(selfTestsSupported, valueStr, falseValue: null, falseValueCondition: null, title: "SMART short self-test", toolTipText: null));
                results.Add(DiskAttribute.Create(extendedSelfTestsSupported, falseValue: null, falseValueCondition: null, title: "SMART extended self-test", toolTipText: null));
                results.Add(DiskAttribute.Create(conveyanceTestsSupported, falseValue: null, falseValueCondition: null, title: "SMART conveyance test", toolTipText: null));
                results.Add(DiskAttribute.Create(selectiveTestsSupported, falseValue: null, falseValueCondition: null, title: "SMART selective test", toolTipText: null));

                valueStr = "";
                // The offline collection status is mapped the same way. Unnamed values leave the
                // description empty.
                switch (data.Value.OfflineDataCollectionStatus)
                {
                    case CyriLio.Smart.OfflineDataCollectionStatusFlags.AbortedByDeviceWithFatalError:
                        valueStr = "Aborted, fatal error";
                        break;

                    case CyriLio.Smart.OfflineDataCollectionStatusFlags.AbortedByInterruptingCommand:
                        valueStr = "Aborted, interrupted by command";
                        break;

                    case CyriLio.Smart.OfflineDataCollectionStatusFlags.CompletedWithoutError:
                        valueStr = "Completed, no error";
                        break;

                    case CyriLio.Smart.OfflineDataCollectionStatusFlags.InProgress:
                        // Progress is 100 minus the percent remaining. For example, 30 % remaining
                        // gives "In progress, 70% complete".
                        valueStr = "In progress, " + (100 - data.Value.SelfTestPercentRemaining) + "% complete";
                        break;

                    case CyriLio.Smart.OfflineDataCollectionStatusFlags.NeverStartted:
                        valueStr = "Never started";
                        break;

                    case CyriLio.Smart.OfflineDataCollectionStatusFlags.SuspendedByInterruptingCommand:
                        valueStr = "Suspended, interrupted by command";
                        break;
                }

                // Offline scanning counts as supported only when the read-scanning bit is set and
                // the Vendor1 bit is clear.
                results.Add(DiskAttribute.Create(((data.Value.OfflineDataCollectionCapability & OfflineDataCollectionCapabilities.OffLineReadScanning) == OfflineDataCollectionCapabilities.OffLineReadScanning) && (data.Value.OfflineDataCollectionCapability & OfflineDataCollectionCapabilities.Vendor1) != OfflineDataCollectionCapabilities.Vendor1, valueStr, falseValueCondition: null, falseValue: null, title: "SMART offline scan", toolTipText: null));

                return results;
            }
        }
    }

    /// <summary>
    /// SCT feature checklist for ATA devices: six yes/no rows, one for each bit of the single SCT
    /// command transport word. It returns an empty list for cloud drives, missing items, or devices
    /// without ATA identify data.
    /// </summary>
    public IEnumerable<DiskAttribute> SmartCommandTransport
    {
        get
        {
            using (Store.UsingLockContext())
            {
                var results = new List<DiskAttribute>();
                if (!Store.IsInStore(Item))
                    return results;

                if (Item.IsCloudDrive)
                    return results;

                var ata = Item.GetAcsIdentifyDevice();
                if (ata == null)
                    return results;

                results.Add(DiskAttribute.Create((ata.Native.SctCommandTransport & CyriLio.Acs.Native.SctCommandTransportFlags.SctCommandTransport) == CyriLio.Acs.Native.SctCommandTransportFlags.SctCommandTransport, falseValue: null, falseValueCondition: null, title: "SCT command transport", toolTipText: null));
                results.Add(DiskAttribute.Create((ata.Native.SctCommandTransport & CyriLio.Acs.Native.SctCommandTransportFlags.SctCommandTransportDataTables) == CyriLio.Acs.Native.SctCommandTransportFlags.SctCommandTransportDataTables, falseValue: null, falseValueCondition: null, title: "SCT data tables", toolTipText: null));
                results.Add(DiskAttribute.Create((ata.Native.SctCommandTransport & CyriLio.Acs.Native.SctCommandTransportFlags.SctCommandTransportErrorRecoveryControl) == CyriLio.Acs.Native.SctCommandTransportFlags.SctCommandTransportErrorRecoveryControl, falseValue: null, falseValueCondition: null, title: "SCT error recovery control", toolTipText: null));
                results.Add(DiskAttribute.Create((ata.Native.SctCommandTransport & CyriLio.Acs.Native.SctCommandTransportFlags.SctCommandTransportFeatureControl) == CyriLio.Acs.Native.SctCommandTransportFlags.SctCommandTransportFeatureControl, falseValue: null, falseValueCondition: null, title: "SCT feature control", toolTipText: null));
                results.Add(DiskAttribute.Create((ata.Native.SctCommandTransport & CyriLio.Acs.Native.SctCommandTransportFlags.SctCommandTransportLongSectorAccess) == CyriLio.Acs.Native.SctCommandTransportFlags.SctCommandTransportLongSectorAccess, falseValue: null, falseValueCondition: null, title: "SCT long sector access", toolTipText: null));
                results.Add(DiskAttribute.Create((ata.Native.SctCommandTransport & CyriLio.Acs.Native.SctCommandTransportFlags.SctCommandTransportWriteSame) == CyriLio.Acs.Native.SctCommandTransportFlags.SctCommandTransportWriteSame, falseValue: null, falseValueCondition: null, title: "SCT write same", toolTipText: null));

                return results;
            }
        }
    }

    /// <summary>
    /// NVMe identity rows. This property returns null, not an empty list, when the item is gone or
    /// is a cloud drive, and it returns an empty list when there is no NVMe identify data. Callers
    /// must handle both outcomes.
    /// </summary>
    public IEnumerable<DiskAttribute> NvmeIdentification
    {
        get
        {
            using (Store.UsingLockContext())
            {
                if (!Store.IsInStore(Item))
                    return null;

                if (Item.IsCloudDrive)
                    return null;

                List<DiskAttribute> results = new List<DiskAttribute>();
                var ctrl = Item.GetNvmeControllerIdentify();

                if (ctrl == null)
                    return results;

                // Ids are printed in uppercase hex without leading zeros, for example "0x1A".
                results.Add(DiskAttribute.Create("PCI vendor ID", $"0x{ctrl.VendorID:X}"));
                results.Add(DiskAttribute.Create("PCI subsystem vendor ID", $"0x{ctrl.SubsystemVendorID:X}"));
                results.Add(DiskAttribute.Create("Controller ID", $"0x{ctrl.ControllerId:X}",
                    toolTipText: "Contains the NVM subsystem unique controller identifier associated with the controller."));
                // The FRU identifier's bytes go through the BigInteger(byte[]) constructor, which
                // reads them as little-endian two's complement. The hex text therefore lists the
                // bytes in reverse array order. It is shown only when
                // HasFruGloballyUniqueIdentifier is true.
                results.Add(DiskAttribute.Create(ctrl.HasFruGloballyUniqueIdentifier, $"0x{new BigInteger(ctrl.FruGloballyUniqueIdentifier):X}",
                    title: "FRU globally unique identifier",
                    toolTipText: "This field contains a 128-bit value that is globally unique for a given Field Replaceable Unit (FRU). Refer to the NVM Express Management Interface (NVMe-MI) specification for the definition of a FRU. This field remains fixed throughout the life of the FRU. This field shall contain the same value for each controller associated with a given FRU."));
                // Positional arguments: condition, value, falseValueCondition, falseValue, title,
                // tooltip. An empty qualified name gives Status No with no description, and a
                // present one gives Yes with the name.
                results.Add(DiskAttribute.Create(!string.IsNullOrEmpty(ctrl.NvmSubsystemNvmeQualifiedName), ctrl.NvmSubsystemNvmeQualifiedName,
                    string.IsNullOrEmpty(ctrl.NvmSubsystemNvmeQualifiedName), null, "NVM subsystem NVMe qualified name",
                    "This field specifies the NVM Subsystem NVMe Qualified Name. Support for this field is mandatory if the controller supports revision 1.2.1 or later of the NVMe specification. "));


                return results;
            }
        }
    }

    /// <summary>
    /// NVMe controller capability checklist, grouped as multi-path, async events, attributes, admin
    /// commands, firmware, log pages, power, RPMB, keep-alive, thermal, sanitize, NVM commands,
    /// format and SGL. It requires the item in the store, a global SettingsInfo read via
    /// Main.Store, and NVMe identify data. It returns an empty list otherwise.
    /// </summary>
    public IEnumerable<DiskAttribute> NvmeCapabilities
    {
        get
        {
            using (Store.UsingLockContext())
            {
                var results = new List<DiskAttribute>();
                if (!Store.IsInStore(Item))
                    return results;

                if (Main.Store.GetFirstObject<SettingsInfo>() == null)
                    return results;

                var ctrl = Item.GetNvmeControllerIdentify();
                if (ctrl == null)
                    return results;

                // Controller Multi-Path I/O and Namespace Sharing Capabilities
                results.Add(DiskAttribute.Create(ctrl.ControllerMultiPathIoAndNamespaceSharingCapabilities.HasFlag(ControllerIdentifyInfo.ControllerMultiPathIoAndNamespaceSharingCapabilitiesEnum.ControllerIsAssociatedWithSrIovVirtualFunction), falseValue: null, falseValueCondition: null, title: "Controller is associated with an SR-IOV Virtual Function", toolTipText: "If set, then the controller is associated with an SR-IOV Virtual Function. If cleared, then the controller is associated with a PCI Function or a Fabrics connection."));
                results.Add(DiskAttribute.Create(ctrl.ControllerMultiPathIoAndNamespaceSharingCapabilities.HasFlag(ControllerIdentifyInfo.ControllerMultiPathIoAndNamespaceSharingCapabilitiesEnum.NvmSubsystemMayContainTwoOrMoreControllers), falseValue: null, falseValueCondition: null, title: "NVM subsystem may contain two or more controllers", toolTipText: "If set, then the NVM subsystem may contain two or more controllers. If cleared, then the NVM subsystem contains only a single controller. An NVM subsystem that contains multiple controllers may be used by multiple hosts, or may provide multiple paths for a single host."));
                results.Add(DiskAttribute.Create(ctrl.ControllerMultiPathIoAndNamespaceSharingCapabilities.HasFlag(ControllerIdentifyInfo.ControllerMultiPathIoAndNamespaceSharingCapabilitiesEnum.NvmSubsystemMayContainMoreThanOneNvmSubsystemPort), falseValue: null, falseValueCondition: null, title: "NVM subsystem may contain more than one NVM subsystem port", toolTipText: "If set, then the NVM subsystem may contain more than one NVM subsystem port. If cleared, then the NVM subsystem contains only a single NVM subsystem port."));

                // Optional Asynchronous Events Supported
                results.Add(DiskAttribute.Create(ctrl.OptionalAsynchronousEventsSupported.HasFlag(ControllerIdentifyInfo.OptionalAsynchronousEventsSupportedEnum.FirmwareActivationNotices), falseValue: null, falseValueCondition: null, title: "Controller supports sending Firmware Activation Notices", toolTipText: "If set, the controller supports sending Firmware Activation Notices. If cleared, then the controller does not support the Firmware Activation Notices event."));
                results.Add(DiskAttribute.Create(ctrl.OptionalAsynchronousEventsSupported.HasFlag(ControllerIdentifyInfo.OptionalAsynchronousEventsSupportedEnum.NamespaceAttributeNotices), falseValue: null, falseValueCondition: null, title: "Controller supports sending Namespace Attribute Notices", toolTipText: "If set, the controller supports sending Namespace Attribute Notices and the associated Changed Namespace List log page. If cleared, then the controller does not support the Namespace Attribute Notices event for the associated Changed Namespace List log page."));

                // Controller Attributes
                results.Add(DiskAttribute.Create(ctrl.ControllerAttributes.HasFlag(ControllerIdentifyInfo.ControllerAttributesEnum.NonOperationalPowerStatePermissiveMode), falseValue: null, falseValueCondition: null, title: "Non-operational power state permissive mode", toolTipText: "If set, then the controller supports host control of whether the controller may temporarily exceed the power of a non-operational power state for the purpose of executing controller initiated background operations in a non-operational power state (i.e., Non-Operational Power State Permissive Mode supported). If cleared, then the controller does not support host control of whether the controller may exceed the power of a nonoperational state for the purpose of executing controller initiated background operations in a non-operational state (i.e., Non-Operational Power State Permissive Mode not supported)."));
                results.Add(DiskAttribute.Create(ctrl.ControllerAttributes.HasFlag(ControllerIdentifyInfo.ControllerAttributesEnum.A128BitHostIdentifier), falseValue: null, falseValueCondition: null, title: "128-bit host identifier", toolTipText: "If set, then the controller supports a 128-bit Host Identifier. If cleared, then the controller does not support a 128-bit Host Identifier."));

                // Optional Admin Command Support
                results.Add(DiskAttribute.Create(ctrl.OptionalAdminCommandSupport.HasFlag(ControllerIdentifyInfo.OptionalAdminCommandSupportEnum.DoorbellBufferConfigCommand), falseValue: null, falseValueCondition: null, title: "Controller supports the Doorbell Buffer Config command", toolTipText: "If set, then the controller supports the Doorbell Buffer Config command. If cleared, then the controller does not support the Doorbell Buffer Config command."));
                results.Add(DiskAttribute.Create(ctrl.OptionalAdminCommandSupport.HasFlag(ControllerIdentifyInfo.OptionalAdminCommandSupportEnum.VirtualizationManagementCommand), falseValue: null, falseValueCondition: null, title: "Controller supports the Virtualization Management command", toolTipText: "If set, then the controller supports the Virtualization Management command. If cleared, then the controller does not support the Virtualization Management command."));
                results.Add(DiskAttribute.Create(ctrl.OptionalAdminCommandSupport.HasFlag(ControllerIdentifyInfo.OptionalAdminCommandSupportEnum.NVMe_MISendAndNVMe_MIReceiveCommands), falseValue: null, falseValueCondition: null, title: "Controller supports the NVMe-MI Send and NVMe-MI Receive commands", toolTipText: "If set, then the controller supports the NVMe-MI Send and NVMe-MI Receive commands. If cleared, then the controller does not support the NVMeMI Send and NVMe-MI Receive commands."));
                results.Add(DiskAttribute.Create(ctrl.OptionalAdminCommandSupport.HasFlag(ControllerIdentifyInfo.OptionalAdminCommandSupportEnum.Directives), falseValue: null, falseValueCondition: null, title: "Controller supports Directives", toolTipText: "If set, then the controller supports Directives. If cleared, then the controller does not support Directives. A controller that supports Directives shall support the Directive Send and Directive Receive commands."));
                results.Add(DiskAttribute.Create(ctrl.OptionalAdminCommandSupport.HasFlag(ControllerIdentifyInfo.OptionalAdminCommandSupportEnum.DeviceSelfTestCommand), falseValue: null, falseValueCondition: null, title: "Controller supports the Device Self-test command", toolTipText: "If set, then the controller supports the Device Self-test command. If cleared, then the controller does not support the Device Self-test command."));

                // The self-test time row is added only when the value exists, and it is printed as
                // the raw value with no unit attached.
                if (ctrl.ExtendedDeviceSelfTestTime != null)
                    results.Add(DiskAttribute.Create("Extended device self-test time", $"{ctrl.ExtendedDeviceSelfTestTime}", toolTipText: "This field indicates the nominal amount of time (in one minute units) that the controller takes to complete an extended device self-test operation when in power state 0."));

                // Status is Yes only for the one-operation-per-subsystem option. Any other
                // non-null option shows No.
                if (ctrl.DeviceSelfTestOption != null)
                    results.Add(DiskAttribute.Create(ctrl.DeviceSelfTestOption == ControllerIdentifyInfo.DeviceSelfTestOptionEnum.OneDeviceSelfTestOperationInProgressAtATime, falseValue: null, falseValueCondition: null, title: "One device self-test operation per NVM subsystem", toolTipText: "If set, then the NVM subsystem supports only one device self-test operation in progress at a time. If cleared, then the NVM subsystem supports one device self-test operation per controller at a time."));

                results.Add(DiskAttribute.Create(ctrl.OptionalAdminCommandSupport.HasFlag(ControllerIdentifyInfo.OptionalAdminCommandSupportEnum.NamespaceManagementAndNamespaceAttachmentCommands), falseValue: null, falseValueCondition: null, title: "Controller supports the Namespace Management / Attachment commands", toolTipText: "If set, then the controller supports the Namespace Management and Namespace Attachment commands. If cleared, then the controller does not support the Namespace Management and Namespace Attachment commands."));

                // Both capacity rows are added only when their values exist, and they are printed
                // in bytes with group separators.
                if (ctrl.TotalNvmCapacity != null)
                    results.Add(DiskAttribute.Create("Total NVM capacity", $"{ctrl.TotalNvmCapacity:#,0} B", toolTipText: "This field indicates the total NVM capacity in the NVM subsystem. The value is in bytes. This field shall be supported if Namespace Management and Namespace Attachment commands are supported."));

                if (ctrl.UnallocatedNvmCapacity != null)
                    results.Add(DiskAttribute.Create("Unallocated NVM capacity", $"{ctrl.UnallocatedNvmCapacity:#,0} B", toolTipText: "This field indicates the unallocated NVM capacity in the NVM subsystem. The value is in bytes. This field shall be supported if Namespace Management and Namespace Attachment commands are supported."));

                // A namespace count of 0 swaps the value for "Not supported".
                results.Add(DiskAttribute.Create("Number of namespaces", $"{ctrl.NumberOfNamespaces}", ctrl.NumberOfNamespaces == 0, falseValue: "Not supported", toolTipText: "This field defines the maximum number of namespaces supported by the controller. This field also represents the maximum value of a valid NSID for the controller."));
                results.Add(DiskAttribute.Create(ctrl.OptionalAdminCommandSupport.HasFlag(ControllerIdentifyInfo.OptionalAdminCommandSupportEnum.FirmwareCommitAndFirmwareImageDownloadCommands), falseValue: null, falseValueCondition: null, title: "Controller supports the Firmware Commit / Image Download commands", toolTipText: "If set, then the controller supports the Firmware Commit and Firmware Image Download commands. If cleared, then the controller does not support the Firmware Commit and Firmware Image Download commands."));
                results.Add(DiskAttribute.Create(ctrl.OptionalAdminCommandSupport.HasFlag(ControllerIdentifyInfo.OptionalAdminCommandSupportEnum.FormatNvmCommand), falseValue: null, falseValueCondition: null, title: "Controller supports the Format NVM command", toolTipText: "If set, then the controller supports the Format NVM command. If cleared, then the controller does not support the Format NVM command."));
                results.Add(DiskAttribute.Create(ctrl.OptionalAdminCommandSupport.HasFlag(ControllerIdentifyInfo.OptionalAdminCommandSupportEnum.SecuritySendAndSecurityReceiveCommands), falseValue: null, falseValueCondition: null, title: "Controller supports the Security Send / Receive commands", toolTipText: "If set, then the controller supports the Security Send and Security Receive commands. If cleared, then the controller does not support the Security Send and Security Receive commands."));

                results.Add(DiskAttribute.Create(ctrl.FirmwareUpdates.HasFlag(ControllerIdentifyInfo.FirmwareUpdatesEnum.FirmwareActivationWithoutAReset), falseValue: null, falseValueCondition: null, title: "Controller supports firmware activation without a reset", toolTipText: "If set, indicates that the controller supports firmware activation without a reset. If cleared, then the controller requires a reset for firmware to be activated."));
                // The slot count is printed as reported, with no range check.
                results.Add(DiskAttribute.Create("Firmware slot count", $"{ctrl.FirmwareSlotCount:#,0}", toolTipText: "This field indicate the number of firmware slots that the controller supports. This field shall specify a value between one and seven, indicating that at least one firmware slot is supported and up to seven maximum. This corresponds to firmware slots 1 through 7."));
                results.Add(DiskAttribute.Create(ctrl.FirmwareUpdates.HasFlag(ControllerIdentifyInfo.FirmwareUpdatesEnum.FirstFirmwareSlot1IsReadOnly), falseValue: null, falseValueCondition: null, title: "Firmware slot 1 is read only", toolTipText: "If set, indicates that the first firmware slot (slot 1) is read only. If cleared, then the first firmware slot (slot 1) is read/write. Implementations may choose to have a baseline read only firmware image."));

                // The granularity tooltip is shared by whichever of the three rows below is
                // chosen. Option values outside the three cases add no row at all.
                string firmwareUpdateGranularityHuman = "This field indicates the minimum granularity and alignment of the data provided in the Firmware Image Download command. If the data in the Firmware Image Download command does not conform to these granularity and alignment requirements, the firmware update may fail. For the broadest interoperability with software, it is recommended that the controller set this value to the lowest value possible.";
                switch (ctrl.FirmwareUpdateGranularityOptions)
                {
                    case ControllerIdentifyInfo.FirmwareUpdateGranularityOptionsEnum.NoInformationProvided:
                        results.Add(DiskAttribute.Create("Firmware update granularity", "No information", toolTipText: firmwareUpdateGranularityHuman));
                        break;
                    case ControllerIdentifyInfo.FirmwareUpdateGranularityOptionsEnum.NoRestriction:
                        results.Add(DiskAttribute.Create("Firmware update granularity", "No restriction", toolTipText: firmwareUpdateGranularityHuman));
                        break;
                    case ControllerIdentifyInfo.FirmwareUpdateGranularityOptionsEnum.GranularityInformationProvided:
                        // When granularity information is claimed but the size is null, the row
                        // reads "Not defined".
                        results.Add(DiskAttribute.Create("Firmware update granularity", $"{ctrl.FirmwareUpdateGranularity:#,0} B", ctrl.FirmwareUpdateGranularity == null, falseValue: "Not defined", toolTipText: firmwareUpdateGranularityHuman));
                        break;
                }

                results.Add(DiskAttribute.Create(ctrl.LogPageAttributes.HasFlag(ControllerIdentifyInfo.LogPageAttributesEnum.SupportsTelemetryHostInitiatedAndTelemetryControllerInitiatedLogPagesAndSendingTelemetryLogNotices), falseValue: null, falseValueCondition: null, title: "Controller supports Telemetry log pages", toolTipText: "If set, then the controller supports the Telemetry Host-Initiated and Telemetry Controller-Initiated log pages and sending Telemetry Log Notices. If cleared, then the controller does not support the Telemetry Host-Initiated and Telemetry Controller-Initiated log pages and Telemetry Log Notice events."));
                results.Add(DiskAttribute.Create(ctrl.LogPageAttributes.HasFlag(ControllerIdentifyInfo.LogPageAttributesEnum.SupportsExtendedDataForGetLogPage), falseValue: null, falseValueCondition: null, title: "Controller supports extended data for Get Log Page", toolTipText: "If set, then the controller supports extended data for Get Log Page. If cleared, then the controller does not support extended data for Get Log Page."));
                results.Add(DiskAttribute.Create(ctrl.LogPageAttributes.HasFlag(ControllerIdentifyInfo.LogPageAttributesEnum.SupportsCommandsSupportedAndEffectsLogPage), falseValue: null, falseValueCondition: null, title: "Controller supports the Commands Supported / Effects log page", toolTipText: "If set, then the controller supports the Commands Supported and Effects log page. If cleared, then the controller does not support the Commands Supported and Effects log page."));
                results.Add(DiskAttribute.Create(ctrl.LogPageAttributes.HasFlag(ControllerIdentifyInfo.LogPageAttributesEnum.SupportsSmartPerNamespace), falseValue: null, falseValueCondition: null, title: "Controller supports SMART log page per namespace", toolTipText: "If set, then the controller supports the SMART / Health information log page on a per namespace basis. If cleared, then the controller does not support the SMART / Health information log page on a per namespace basis."));

                // Both counts are zero-based in the identify data, so 1 is added for display. For
                // example, a raw value of 63 error log entries shows as "64", and a raw value of 4
                // shows as "5" power states.
                results.Add(DiskAttribute.Create("Error log page entries", $"{ctrl.ErrorLogPageEntries + 1:#,0}", toolTipText: "This field indicates the maximum number of Error Information log entries that are stored by the controller."));
                results.Add(DiskAttribute.Create("Number of power states supported", $"{ctrl.NumberOfPowerStatesSupported + 1:#,0}", toolTipText: "This field indicates the number of NVM Express power states supported by the controller. A controller shall support at least one power state and may support up to 31 additional power states (i.e., up to 32 total)."));
                results.Add(DiskAttribute.Create(ctrl.AdminVendorSpecificCommandConfiguration.HasFlag(ControllerIdentifyInfo.AdminVendorSpecificCommandConfigurationEnum.StandardAdminVendorSpecificCommands), falseValue: null, falseValueCondition: null, title: "Standard admin vendor specific commands", toolTipText: "If set, indicates that all Admin Vendor Specific Commands use the format defined in the NVMe specification. If cleared, indicates that the format of all Admin Vendor Specific Commands are vendor specific."));
                results.Add(DiskAttribute.Create(ctrl.AutonomousPowerStateTransitionAttributes.HasFlag(ControllerIdentifyInfo.AutonomousPowerStateTransitionAttributesEnum.ControllerSupportsAutonomousPowerStateTransitions), falseValue: null, falseValueCondition: null, title: "Controller supports autonomous power state transitions", toolTipText: "If set, then the controller supports autonomous power state transitions. If cleared, then the controller does not support autonomous power state transitions."));
                results.Add(DiskAttribute.Create(ctrl.HostMemoryBufferSupported, falseValue: null, falseValueCondition: null, title: "Host memory buffer supported", toolTipText: "If set, then the Host Memory Buffer feature is supported. If this field is cleared, then the Host Memory Buffer feature is not supported."));

                // The preferred and minimum size rows appear only when a host memory buffer is
                // supported. A null preferred size reads "Not supported", and a null minimum reads
                // "Any amount".
                if (ctrl.HostMemoryBufferSupported)
                {
                    results.Add(DiskAttribute.Create("Host memory buffer preferred size", $"{ctrl.HostMemoryBufferPreferredSize:#,0} B", ctrl.HostMemoryBufferPreferredSize == null, falseValue: "Not supported", toolTipText: "This field indicates the preferred size that the host is requested to allocate for the Host Memory Buffer feature in 4KB units. This value shall be larger than or equal to the Host Memory Buffer Minimum Size."));
                    results.Add(DiskAttribute.Create("Host memory buffer minimum size", $"{ctrl.HostMemoryBufferMinimumSize:#,0} B", ctrl.HostMemoryBufferMinimumSize == null, falseValue: "Any amount", toolTipText: "This field indicates the minimum size that the host is requested to allocate for the Host Memory Buffer feature in 4KB units. If this field is set to \"Any amount\", then the host is requested to allocate any amount of host memory possible up to the HMPRE value."));
                }

                results.Add(DiskAttribute.Create(ctrl.ReplayProtectedMemoryBlockSupport.IsSupported, falseValue: null, falseValueCondition: null, title: "Controller supports one or more RPMBs", toolTipText: "This field indicates if the controller supports one or more Replay Protected Memory Blocks (RPMBs). If cleared, this indicates the controller does not support Replay Protected Memory Blocks. If this field is set, then the controller shall support the Security Send and Security Receive commands."));
                // The four RPMB detail rows appear only when RPMB is supported. Each one switches
                // to "Not supported" when the unit count is 0, even if its own field has a value.
                if (ctrl.ReplayProtectedMemoryBlockSupport.IsSupported)
                {
                    results.Add(DiskAttribute.Create("Number of RPMB units", $"{ctrl.ReplayProtectedMemoryBlockSupport.NumberOfRpmbUnits:#,0}", ctrl.ReplayProtectedMemoryBlockSupport.NumberOfRpmbUnits == 0, falseValue: "Not supported", toolTipText: "This field indicates the number of RPMB targets the controller supports. All RPMB targets supported shall have the same capabilities as defined in the RPMBS field."));
                    results.Add(DiskAttribute.Create("Authentication method", $"{ctrl.ReplayProtectedMemoryBlockSupport.AuthenticationMethod}", ctrl.ReplayProtectedMemoryBlockSupport.NumberOfRpmbUnits == 0, falseValue: "Not supported", toolTipText: "This field indicates the authentication method used to access all RPMBs in the controller."));
                    results.Add(DiskAttribute.Create("Total size", $"{ctrl.ReplayProtectedMemoryBlockSupport.TotalSize:#,0} B", ctrl.ReplayProtectedMemoryBlockSupport.NumberOfRpmbUnits == 0, falseValue: "Not supported", toolTipText: "This field indicates the size of each RPMB supported in the controller (in 128KB units)."));
                    results.Add(DiskAttribute.Create("Access size", $"{ctrl.ReplayProtectedMemoryBlockSupport.AccessSize:#,0} B", ctrl.ReplayProtectedMemoryBlockSupport.NumberOfRpmbUnits == 0, falseValue: "Not supported", toolTipText: "This field indicates the size that may be read or written per RPMB access by Security Send or Security Receive commands for this controller (in 512B units)."));
                }

                results.Add(DiskAttribute.Create(ctrl.KeepAliveSupported, falseValue: null, falseValueCondition: null, title: "Keep alive supported", toolTipText: "Keep Alive shall be supported for NVMe over Fabrics implementations."));
                // The granularity is read from a nullable TimeSpan in milliseconds. A null value
                // swaps the text for "Not supported".
                if (ctrl.KeepAliveSupported)
                    results.Add(DiskAttribute.Create("Keep alive granularity", $"{ctrl.KeepAliveSupportGranularity?.TotalMilliseconds:#,0} milliseconds", ctrl.KeepAliveSupportGranularity == null, falseValue: "Not supported", toolTipText: "This field indicates the granularity of the Keep Alive Timer in 100 ms units."));

                results.Add(DiskAttribute.Create(ctrl.HostControlledThermalManagementAttributes.HasFlag(ControllerIdentifyInfo.HostControlledThermalManagementAttributesEnum.ControllerSupportsHostControlledThermalManagement), falseValue: null, falseValueCondition: null, title: "Controller supports host controlled thermal management", toolTipText: "If set, then the controller supports host controlled thermal management. If cleared, then the controller does not support host controlled thermal management."));
                // Only the minimum temperature is checked before both rows are added. A null
                // maximum therefore still produces a "Not reported" maximum row.
                if (ctrl.MinimumThermalManagementTemperatureKelvin != null)
                {
                    // Kelvin values are converted to Celsius before formatting. When the value is
                    // null, falseCondition replaces the text with "Not reported".
                    results.Add(DiskAttribute.Create("Minimum thermal management temperature", ToCelsiusFromKelvin(ctrl.MinimumThermalManagementTemperatureKelvin).ToTemperatureText(), ctrl.MinimumThermalManagementTemperatureKelvin == null, falseValue: "Not reported", toolTipText: "This field indicates the minimum temperature that the host may request in the Thermal Management Temperature 1 field and Thermal Management Temperature 2 field of a Set Features command with the Feature Identifier field set to 0x10."));
                    results.Add(DiskAttribute.Create("Maximum thermal management temperature", ToCelsiusFromKelvin(ctrl.MaximumThermalManagementTemperatureKelvin).ToTemperatureText(), ctrl.MaximumThermalManagementTemperatureKelvin == null, falseValue: "Not reported", toolTipText: "This field indicates the maximum temperature that the host may request in the Thermal Management Temperature 1 field and Thermal Management Temperature 2 field of the Set Features command with the Feature Identifier set to 0x10."));
                }


                results.Add(DiskAttribute.Create(ctrl.SanitizeSupported, falseValue: null, falseValueCondition: null, title: "Controller supports sanitize operations", toolTipText: "If set, then the controller supports one or more sanitize operations. If cleared, then the controller does not support any sanitize operations."));
                // The three erase-method rows appear only when sanitize is supported at all.
                if (ctrl.SanitizeSupported)
                {
                    results.Add(DiskAttribute.Create(ctrl.SanitizeCapabilities.HasFlag(ControllerIdentifyInfo.SanitizeCapabilitiesEnum.ControllerSupportsTheOverwriteSanitize), falseValue: null, falseValueCondition: null, title: "Controller supports the Overwrite sanitize operation", toolTipText: "If set, then the controller supports the Overwrite sanitize operation. If cleared, then the controller does not support the Overwrite sanitize operation."));
                    results.Add(DiskAttribute.Create(ctrl.SanitizeCapabilities.HasFlag(ControllerIdentifyInfo.SanitizeCapabilitiesEnum.ControllerSupportsTheBlockEraseSanitizeOperation), falseValue: null, falseValueCondition: null, title: "Controller supports the Block Erase sanitize operation", toolTipText: "If set, then the controller supports the Block Erase sanitize operation. If cleared, then the controller does not support the Block Erase sanitize operation."));
                    results.Add(DiskAttribute.Create(ctrl.SanitizeCapabilities.HasFlag(ControllerIdentifyInfo.SanitizeCapabilitiesEnum.ControllerSupportsTheCryptoEraseSanitizeOperation), falseValue: null, falseValueCondition: null, title: "Controller supports the Crypto Erase sanitize operation", toolTipText: "If set, then the controller supports the Crypto Erase sanitize operation. If cleared, then the controller does not support the Crypto Erase sanitize operation."));
                }


                results.Add(DiskAttribute.Create(ctrl.OptionalNvmCommandSupport.HasFlag(ControllerIdentifyInfo.OptionalNvmCommandSupportEnum.ControllerSupportsTimestampFeature), falseValue: null, falseValueCondition: null, title: "Controller supports the Timestamp feature", toolTipText: "If set, then the controller supports the Timestamp feature. If cleared, then the controller does not support the Timestamp feature."));
                results.Add(DiskAttribute.Create(ctrl.OptionalNvmCommandSupport.HasFlag(ControllerIdentifyInfo.OptionalNvmCommandSupportEnum.ControllerSupportsReservations), falseValue: null, falseValueCondition: null, title: "Controller supports reservations", toolTipText: "If set, then the controller supports reservations. If cleared, then the controller does not support reservations. If the controller supports reservations, then it shall support the following commands associated with reservations: Reservation Report, Reservation Register, Reservation Acquire, and Reservation Release."));
                results.Add(DiskAttribute.Create(ctrl.OptionalNvmCommandSupport.HasFlag(ControllerIdentifyInfo.OptionalNvmCommandSupportEnum.ControllerSupportsSaveFieldNonZeroInSetFeaturesAndSelectFieldNonZeroInGetFeatures), falseValue: null, falseValueCondition: null, title: "Controller supports Save / Select field <> 0 in Get / Set Features", toolTipText: "If set, then the controller supports the Save field set to a non-zero value in the Set Features command and the Select field set to a non-zero value in the Get Features command. If cleared, then the controller does not support the Save field set to a non-zero value in the Set Features command and the Select field set to a non-zero value in the Get Features command."));
                results.Add(DiskAttribute.Create(ctrl.OptionalNvmCommandSupport.HasFlag(ControllerIdentifyInfo.OptionalNvmCommandSupportEnum.ControllerSupportsWriteZeroesCommand), falseValue: null, falseValueCondition: null, title: "Controller supports the Write Zeroes command", toolTipText: "If set, then the controller supports the Write Zeroes command. If cleared, then the controller does not support the Write Zeroes command."));
                results.Add(DiskAttribute.Create(ctrl.OptionalNvmCommandSupport.HasFlag(ControllerIdentifyInfo.OptionalNvmCommandSupportEnum.ControllerSupportsDatasetManagementCommand), falseValue: null, falseValueCondition: null, title: "Controller supports the Dataset Management command", toolTipText: "If set, then the controller supports the Dataset Management command. If cleared, then the controller does not support the Dataset Management command."));
                results.Add(DiskAttribute.Create(ctrl.OptionalNvmCommandSupport.HasFlag(ControllerIdentifyInfo.OptionalNvmCommandSupportEnum.ControllerSupportsWriteUncorrectableCommand), falseValue: null, falseValueCondition: null, title: "Controller supports the Write Uncorrectable command", toolTipText: "If set, then the controller supports the Write Uncorrectable command. If cleared, then the controller does not support the Write Uncorrectable command."));
                results.Add(DiskAttribute.Create(ctrl.OptionalNvmCommandSupport.HasFlag(ControllerIdentifyInfo.OptionalNvmCommandSupportEnum.ControllerSupportsCompareCommand), falseValue: null, falseValueCondition: null, title: "Controller supports the Compare command", toolTipText: "If set, then the controller supports the Compare command. If cleared, then the controller does not support the Compare command."));
                results.Add(DiskAttribute.Create(ctrl.FusedOperationSupported, falseValue: null, falseValueCondition: null, title: "Controller supports the Compare and Write fused operation", toolTipText: "If set, then the controller supports the Compare and Write fused operation. If cleared, then the controller does not support the Compare and Write fused operation. Compare shall be the first command in the sequence."));

                results.Add(DiskAttribute.Create(ctrl.FormatNvmAttributes.HasFlag(ControllerIdentifyInfo.FormatNvmAttributesEnum.CryptographicEraseSupportedPartOfSecureErase), falseValue: null, falseValueCondition: null, title: "Controller supports cryptographic erase", toolTipText: "If set, then cryptographic erase is supported. If cleared, then cryptographic erase is not supported."));
                // Both format rows invert their flag: they show Yes when the
                // applies-to-all-namespaces bit is clear, meaning the operation is per namespace.
                results.Add(DiskAttribute.Create(!ctrl.FormatNvmAttributes.HasFlag(ControllerIdentifyInfo.FormatNvmAttributesEnum.SecureEraseFunctionalityAppliesToAllNamespaces), falseValue: null, falseValueCondition: null, title: "Secure erase per namespaces", toolTipText: "If cleared, then any secure erase performed as part of a format operation results in a secure erase of all namespaces in the NVM subsystem. If set, then any secure erase performed as part of a format results in a secure erase of the particular namespace specified."));
                results.Add(DiskAttribute.Create(!ctrl.FormatNvmAttributes.HasFlag(ControllerIdentifyInfo.FormatNvmAttributesEnum.FormatOperationAppliesToAllNamespaces), falseValue: null, falseValueCondition: null, title: "Format per namespaces", toolTipText: "If cleared, then all namespaces in an NVM subsystem shall be configured with the same attributes and a format (excluding secure erase) of any namespace results in a format of all namespaces in an NVM subsystem. If set, then the controller supports format on a per namespace basis."));

                results.Add(DiskAttribute.Create(ctrl.NvmVendorSpecificCommandsAreStandard, falseValue: null, falseValueCondition: null, title: "Standard NVM vendor specific commands", toolTipText: "If set, indicates that all NVM Vendor Specific Commands use the format defined in the NVMe specification. If cleared, indicates that the format of all NVM Vendor Specific Commands are vendor specific."));

                // Only the two named SGL support values get a description. Status is the raw enum
                // compared with zero, so any non-zero value shows Yes.
                string sglSupport = "";
                switch (ctrl.SglSupport)
                {
                    case ControllerIdentifyInfo.SglSupportEnum.SupportedNoAlignmentNoGranularity:
                        sglSupport = "No alignment / granularity for Data Blocks.";
                        break;
                    case ControllerIdentifyInfo.SglSupportEnum.SupportedWithAlignmentAndGranularity:
                        sglSupport = " Dword alignment / granularity for Data Blocks.";
                        break;
                }
                results.Add(DiskAttribute.Create((uint)ctrl.SglSupport != 0, sglSupport, title: "SGLs supported", toolTipText: "This field is used to determine the SGL support for the NVM Command Set."));
                // The six SGL attribute rows are listed only when SGLs are supported in some form.
                if (ctrl.SglSupport != ControllerIdentifyInfo.SglSupportEnum.NotSupported)
                {
                    results.Add(DiskAttribute.Create(ctrl.SglSupportAttributes.HasFlag(ControllerIdentifyInfo.SglSupportAttributesEnum.SupportsAddressFieldSpecifyingOffset), falseValue: null, falseValueCondition: null, title: "Controller supports the Address field in SGL", toolTipText: "If set, then the controller supports the Address field in SGL Data Block, SGL Segment, and SGL Last Segment descriptor types specifying an offset. If cleared, then the Address field specifying an offset is not supported."));
                    results.Add(DiskAttribute.Create(ctrl.SglSupportAttributes.HasFlag(ControllerIdentifyInfo.SglSupportAttributesEnum.SupportsUseOfMptrContainingSglDescriptor), falseValue: null, falseValueCondition: null, title: "Controller supports use of a MPTR containing an SGL Descriptor", toolTipText: "If set, then use of a Metadata Pointer (MPTR) that contains an address of an SGL segment containing exactly one SGL Descriptor that is Qword aligned is supported. If cleared, then use of a MPTR containing an SGL Descriptor is not supported."));
                    results.Add(DiskAttribute.Create(ctrl.SglSupportAttributes.HasFlag(ControllerIdentifyInfo.SglSupportAttributesEnum.SglLengthCanBeGreaterThanTheAmountOfDataToTransfer), falseValue: null, falseValueCondition: null, title: "Controller supports commands that contain a data or metadata SGL of a length larger than the amount of data to be transferred", toolTipText: "If set, then the controller supports commands that contain a data or metadata SGL of a length larger than the amount of data to be transferred. If cleared, then the SGL length shall be equal to the amount of data to be transferred."));
                    results.Add(DiskAttribute.Create(ctrl.SglSupportAttributes.HasFlag(ControllerIdentifyInfo.SglSupportAttributesEnum.SupportedUseOfByteAlignedContiguousPhysicalBufferOfMetadata), falseValue: null, falseValueCondition: null, title: "Controller supports use of a byte aligned contiguous physical buffer of metadata", toolTipText: "If set, then use of a byte aligned contiguous physical buffer of metadata (the Metadata Pointer field) is supported.  If cleared, then use of a byte aligned contiguous physical buffer of metadata is not supported."));
                    results.Add(DiskAttribute.Create(ctrl.SglSupportAttributes.HasFlag(ControllerIdentifyInfo.SglSupportAttributesEnum.SupportedSglBitBucketDescriptor), falseValue: null, falseValueCondition: null, title: "Controller supports SGL Bit Bucket descriptor", toolTipText: "If set, then the SGL Bit Bucket descriptor is supported. If cleared, then the SGL Bit Bucket descriptor is not supported."));
                    results.Add(DiskAttribute.Create(ctrl.SglSupportAttributes.HasFlag(ControllerIdentifyInfo.SglSupportAttributesEnum.KeyedSglDataBlockDescriptor), falseValue: null, falseValueCondition: null, title: "Controller supports a keyed SGL Data Block descriptor", toolTipText: "If set, then the controller supports the Keyed SGL Data Block descriptor. If cleared, then the controller does not support the Keyed SGL Data Block descriptor."));
                }

                return results;
            }
        }
    }

    /// <summary>
    /// NVMe timing, queue and atomicity limits. It returns an empty list when the item is gone or
    /// there is no NVMe identify data.
    /// </summary>
    public IEnumerable<DiskAttribute> NvmeTimingPerformance
    {
        get
        {
            using (Store.UsingLockContext())
            {
                var results = new List<DiskAttribute>();
                if (!Store.IsInStore(Item))
                    return results;

                var ctrl = Item.GetNvmeControllerIdentify();
                if (ctrl == null)
                    return results;

                // A null maximum transfer size means no limit, so the row reads "Unrestricted"
                // instead of a byte count.
                results.Add(DiskAttribute.Create("Maximum data transfer size", $"{ctrl.MaximumDataTransferSize:#,0} B", ctrl.MaximumDataTransferSize == null, falseValue: "Unrestricted", toolTipText: "This field indicates the maximum data transfer size between the host and the controller."));
                results.Add(DiskAttribute.Create("Recommended arbitration burst", $"{ctrl.RecommendedArbitrationBurst:#,0}", toolTipText: "This is the recommended Arbitration Burst size. The value is in commands and is always a power of two (2^n). This is the same units as the Arbitration Burst size."));

                // Both RTD3 latencies are nullable TimeSpans shown in whole microseconds. A null
                // value reads "Not reported".
                results.Add(DiskAttribute.Create("RTD3 entry latency", $"{ctrl.Rtd3EntryLatency?.TotalMicroseconds:#,0} microseconds", ctrl.Rtd3EntryLatency == null, falseValue: "Not reported", toolTipText: "This field indicates the typical latency in microseconds to enter Runtime D3 (RTD3)."));
                results.Add(DiskAttribute.Create("RTD3 resume latency", $"{ctrl.Rtd3ResumeLatency?.TotalMicroseconds:#,0} microseconds", ctrl.Rtd3ResumeLatency == null, falseValue: "Not reported", toolTipText: "This field indicates the typical latency in microseconds resuming from Runtime D3 (RTD3)."));
                // The abort and async-event limits are printed as stored, with no +1 applied,
                // unlike the error-log and power-state counts in NvmeCapabilities.
                results.Add(DiskAttribute.Create("Abort command limit", $"{ctrl.AbortCommandLimit:#,0}", toolTipText: "This field is used to convey the maximum number of concurrently executing Abort commands supported by the controller. This is a 0’s based value.  It is recommended that implementations support concurrent execution of a minimum of four Abort commands."));
                results.Add(DiskAttribute.Create("Asynchronous event request limit", $"{ctrl.AsynchronousEventRequestLimit:#,0}", toolTipText: "This field is used to convey the maximum number of concurrently outstanding Asynchronous Event Request commands supported by the controller. This is a 0’s based value. It is recommended that implementations support a minimum of four Asynchronous Event Request Limit commands outstanding simultaneously."));
                // The firmware activation time is shown in milliseconds, and a null value reads
                // "Not reported".
                results.Add(DiskAttribute.Create("Maximum time for firmware activation", $"{ctrl.MaximumTimeForFirmwareActivation?.TotalMilliseconds:#,0} milliseconds", ctrl.MaximumTimeForFirmwareActivation == null, falseValue: "Not reported", toolTipText: "Indicates the maximum time the controller temporarily stops processing commands to activate the firmware image. This field shall be valid if the controller supports firmware activation without a reset. This field is always in 100 millisecond units."));
                // The queue entry sizes are printed as stored, in bytes.
                results.Add(DiskAttribute.Create("Maximum submission queue entry size", $"{ctrl.SubmissionQueueEntrySize.Maximum:#,0} B", toolTipText: "This field defines the maximum Submission Queue entry size when using the NVM Command Set. This value is larger than or equal to the required SQ entry size. The value is in bytes and is reported as a power of two (2^n). The recommended value is 64, corresponding to a standard NVM Command Set SQ entry size of 64 bytes. Controllers that implement proprietary extensions may support a larger value."));
                results.Add(DiskAttribute.Create("Required submission queue entry size", $"{ctrl.SubmissionQueueEntrySize.Required:#,0} B", toolTipText: "This field defines the required Submission Queue Entry size when using the NVM Command Set. This is the minimum entry size that may be used. The value is in bytes and is always a power of two (2^n). The required value shall be 64."));
                results.Add(DiskAttribute.Create("Maximum completion queue entry size", $"{ctrl.CompletionQueueEntrySize.Maximum:#,0} B", toolTipText: "This field defines the maximum Completion Queue entry size when using the NVM Command Set. This value is larger than or equal to the required CQ entry size. The value is in bytes and is always a power of two (2^n). The recommended value is 16, corresponding to a standard NVM Command Set CQ entry size of 16 bytes. Controllers that implement proprietary extensions may support a larger value."));
                results.Add(DiskAttribute.Create("Required completion queue entry size", $"{ctrl.CompletionQueueEntrySize.Required:#,0} B", toolTipText: "This field defines the required Completion Queue entry size when using the NVM Command Set. This is the minimum entry size that may be used. The value is in bytes and is always a power of two (2^n). The required value shall be 16."));
                // A null maximum outstanding commands value swaps the text for "Not used".
                results.Add(DiskAttribute.Create("Maximum outstanding commands", $"{ctrl.MaximumOutstandingCommands}", ctrl.MaximumOutstandingCommands == null, falseValue: "Not used", toolTipText: "Indicates the maximum number of commands that the controller processes at one time for a particular queue (which may be larger than the size of the corresponding Submission Queue). The host may use this value to size Completion Queues and optimize the number of commands submitted at one time to a particular I/O Queue. This field is mandatory for NVMe over Fabrics and optional for NVMe over PCIe implementations."));

                results.Add(DiskAttribute.Create(ctrl.VolatileWriteCache, falseValue: null, falseValueCondition: null, title: "Volatile write cache", toolTipText: "If set, indicates that a volatile write cache is present. If cleared, a volatile write cache is not present. If a volatile write cache is present, then the host may issue Flush commands."));
                // The tooltip text is reused by both branches of the atomic-write-normal row
                // below.
                string AwupToolTip = "This field indicates the size of the write operation guaranteed to be written atomically to the NVM across all namespaces with any supported namespace format during normal operation. This field is specified in logical blocks and is a 0’s based value. If a write command is submitted with size less than or equal to the AWUN value, the host is guaranteed that the write command is atomic to the NVM with respect to other read or write commands. If a write command is submitted with size greater than the AWUN value, then there is no guarantee of command atomicity. AWUN does not have any applicability to write errors caused by power failure (refer to Atomic Write Unit Power Fail).";
                // When every command is atomic, the fixed text replaces the count. Otherwise a
                // null count reads "None are atomic".
                if (ctrl.AtomicWritesAllCommands)
                    results.Add(DiskAttribute.Create("Atomic write unit normal", "All commands are atomic", toolTipText: AwupToolTip));
                else
                    results.Add(DiskAttribute.Create("Atomic write unit normal", $"{ctrl.AtomicWriteUnitNormal:#,0} LBAs", ctrl.AtomicWriteUnitNormal == null, falseValue: "None are atomic", toolTipText: AwupToolTip));
                // The power-fail atomic unit is shown as a count of logical blocks, and a null
                // value reads "None are atomic".
                results.Add(DiskAttribute.Create("Atomic write unit power fail", $"{ctrl.AtomicWriteUnitPowerFail:#,0} LBAs", ctrl.AtomicWriteUnitPowerFail == null, falseValue: "None are atomic", toolTipText: "This field indicates the size of the write operation guaranteed to be written atomically to the NVM across all namespaces with any supported namespace format during a power fail or error condition. If a write command is submitted with size less than or equal to the AWUPF value, the host is guaranteed that the write is atomic to the NVM with respect to other read or write commands. If a write command is submitted that is greater than this size, there is no guarantee of command atomicity. If the write size is less than or equal to the AWUPF value and the write command fails, then subsequent read commands for the associated logical blocks shall return data from the previous successful write command. If a write command is submitted with size greater than the AWUPF value, then there is no guarantee of data returned on subsequent reads of the associated logical blocks."));

                // The compare-and-write unit is shown as a count of logical blocks, and a null
                // value reads "Not supported".
                results.Add(DiskAttribute.Create("Atomic compare and write unit", $"{ctrl.AtomicCompareAndWriteUnit:#,0} LBAs", ctrl.AtomicCompareAndWriteUnit == null, falseValue: "Not supported", toolTipText: "This field shall be supported if the Compare and Write fused command is supported.  This field is specified in logical blocks and is a 0’s based value."));

                return results;
            }
        }
    }

    /// <summary>
    /// One row per NVMe power state descriptor, titled "1", "2" and so on in enumeration order,
    /// with the descriptor's own text as value and a multi-line tooltip from ToToolTip.
    /// </summary>
    public IEnumerable<DiskAttribute> NvmePowerStates
    {
        get
        {
            using (Store.UsingLockContext())
            {
                var results = new List<DiskAttribute>();
                if (!Store.IsInStore(Item))
                    return results;

                var ctrl = Item.GetNvmeControllerIdentify();
                if (ctrl == null)
                    return results;

                // Numbering starts at 1 for display, so row "1" is the first descriptor
                // enumerated.
                int number = 1;
                foreach (var ps in ctrl.PowerStates)
                {
                    results.Add(DiskAttribute.Create($"{number}", ps.ToString(), toolTipText: ToToolTip(ps)));
                    number++;
                }

                return results;
            }
        }
    }
    /// <summary>
    /// NVMe composite temperature thresholds, warning and critical, converted from Kelvin. It
    /// returns an empty list when the item is gone or there is no NVMe identify data.
    /// </summary>
    public IEnumerable<DiskAttribute> NvmeHealth
    {
        get
        {
            using (Store.UsingLockContext())
            {
                var results = new List<DiskAttribute>();
                if (!Store.IsInStore(Item))
                    return results;

                var ctrl = Item.GetNvmeControllerIdentify();
                if (ctrl == null)
                    return results;

                // The Celsius text is computed even for a null threshold, but falseCondition then
                // replaces it with "Not reported".
                results.Add(DiskAttribute.Create("Warning composite temperature threshold", ToCelsiusFromKelvin(ctrl.WarningCompositeTemperatureThreshold).ToTemperatureText(), ctrl.WarningCompositeTemperatureThreshold == null, falseValue: "Not reported", toolTipText: "This field indicates the minimum Composite Temperature field value (reported in the SMART / Health Information log) that indicates an overheating condition during which controller operation continues. Immediate remediation is recommended (e.g., additional cooling or workload reduction). The platform should strive to maintain a composite temperature below this value. It is recommended that implementations report a value of 343˚K in this field."));
                results.Add(DiskAttribute.Create("Critical composite temperature threshold", ToCelsiusFromKelvin(ctrl.CriticalCompositeTemperatureThreshold).ToTemperatureText(), ctrl.CriticalCompositeTemperatureThreshold == null, falseValue: "Not reported", toolTipText: "This field indicates the minimum Composite Temperature field value (reported in the SMART / Health Information log) that indicates a critical overheating condition (e.g., may prevent continued normal operation, possibility of data loss, automatic device shutdown, extreme performance throttling, or permanent damage)."));

                return results;
            }
        }
    }

    /// <summary>
    /// Converts a nullable Kelvin reading to Celsius through the shared string helper. A null input
    /// returns null instead of calling the helper.
    /// </summary>
    private double? ToCelsiusFromKelvin(ushort? temperature)
    {
        if (temperature == null)
            return null;
        return BelviRo.Extensions.Str.ToCelsius(Convert.ToDouble(temperature), BelviRo.Info.TemperatureInfo.TemperatureTypes.Kelvin);
    }

    /// <summary>
    /// Builds a multi-line tooltip: the descriptor text, then write latency and throughput, then
    /// read latency and throughput, then entry and exit latency when present. Blank lines separate
    /// the groups.
    /// </summary>
    private string ToToolTip(ControllerIdentifyInfo.PowerStateDescriptorInfo ps)
    {
        var sb = new StringBuilder();

        sb.AppendLine($"{ps.ToString()}");
        sb.AppendLine($"");
        sb.AppendLine($"Relative write latency: {ps.RelativeWriteLatency} (0 to 15, lower is faster)");
        sb.AppendLine($"Relative write throughput: {ps.RelativeWriteThroughput} (0 to 15, lower is faster)");
        sb.AppendLine($"");
        sb.AppendLine($"Relative read latency: {ps.RelativeReadLatency} (0 to 15, lower is faster)");
        sb.AppendLine($"Relative read throughput: {ps.RelativeReadThroughput} (0 to 15, lower is faster)");
        sb.AppendLine($"");
        // The entry and exit latency lines are each optional, so a descriptor without them ends on
        // a blank separator line.
        if (ps.EntryLatency != null)
            sb.AppendLine($"Entry latency: {ps.EntryLatency.Value.TotalMilliseconds / 1000:#,0} microseconds");
        if (ps.ExitLatency != null)
            sb.AppendLine($"Exit latency: {ps.ExitLatency.Value.TotalMilliseconds / 1000:#,0} microseconds");

        // Trimming removes the last AppendLine's newline and any trailing blank separator, so the
        // tooltip never ends in empty lines.
        return sb.ToString().TrimEnd('\r', '\n');
    }

    /// <summary>
    /// Pairs each property with its dependencies through the base-class registration calls. The
    /// names are plain strings, so renaming a property means changing its string here too.
    /// </summary>
    public BlockDeviceDetailsDataInfo(Store store, BlockDeviceInfo item) : base(store, item)
    {
        // These property names are registered against the item itself. Reliability and Smart are
        // absent here and are paired only with related types below.
        RegisterWatchSelf("Overview", "WorldWideName", "OrganizationallyUniqueIdentifier", "Port", "AcsCapabilities", "SmartCommandTransport", "NvmeIdentification",
            "NvmeCapabilities", "NvmeTimingPerformance", "NvmePowerStates", "NvmeHealth");

        // SmartHealthInfo is registered as a child type for Smart and AtaDeviceStatisticsLog.
        // ControllerInfo is paired with Overview, SmartMeaningsInfo with Overview and Reliability,
        // and SettingsInfo with Reliability, NvmeCapabilities and NvmeHealth.
        RegisterChildWatchType<SmartHealthInfo>("Smart", "AtaDeviceStatisticsLog");
        RegisterWatchType<ControllerInfo>("Overview");
        RegisterWatchType<SmartMeaningsInfo>("Overview", "Reliability");
        RegisterWatchType<SettingsInfo>("Reliability", "NvmeCapabilities", "NvmeHealth");
    }

    /// <summary>
    /// Maps a signature uniqueness level to display text. Any level other than the two named ones
    /// returns null, which the text factory then shows as an empty description.
    /// </summary>
    internal static string cm(IDeviceInfo.SignatureUniquenessLevels level)
    {
        switch (level)
        {
            case IDeviceInfo.SignatureUniquenessLevels.PseudoUnique:
                return "Pseudo-unique";
            case IDeviceInfo.SignatureUniquenessLevels.GloballyUnique:
                return "Globally unique";
            default:
                break;
        }

        return null;
    }
}
