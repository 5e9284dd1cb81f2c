/*
 * Request object that implements IDeviceInfo and is filled from any other IDeviceInfo by
 * CreateFrom, with an optional HintId on top.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.DeviceIds;

using TeldeTo.Cloud.ClientLibrary.Service.DeviceIds;
using System;

public class GetInfo : IDeviceInfo
{
    public Guid? HintId { get; set; }
    public required ulong Size { get; init; }
    public string? Model { get; init; }

    public IDeviceInfo.SerialNumberConfidenceLevels SerialNumberConfidence { get; init; }
    public string? SerialNumber { get; init; }

    public IDeviceInfo.SignatureUniquenessLevels SignatureUniqueness { get; init; }
    public string? Signature { get; init; }

    public required IDeviceInfo.FileSystemSignature[] FileSystemSignatures { get; init; }

    public required Guid DeviceKey { get; init; }

    /// <summary>
    /// Copies size, model, the serial number and its confidence, the signature and its uniqueness,
    /// the filesystem signatures and the device key. HintId is not copied, so it stays null until a
    /// caller sets it through its setter; this is the only field CreateFrom leaves unset.
    /// </summary>
    public static GetInfo CreateFrom(IDeviceInfo diskInfo)
    {
        // The required members Size, FileSystemSignatures and DeviceKey must all appear in this
        // initializer, or the code will not compile.
        GetInfo info = new()
        {
            Size = diskInfo.Size,
            Model = diskInfo.Model,
            SerialNumberConfidence = diskInfo.SerialNumberConfidence,
            SerialNumber = diskInfo.SerialNumber,
            SignatureUniqueness = diskInfo.SignatureUniqueness,
            Signature = diskInfo.Signature,
            FileSystemSignatures = diskInfo.FileSystemSignatures,
            DeviceKey = diskInfo.DeviceKey
        };

        return info;
    }
}
