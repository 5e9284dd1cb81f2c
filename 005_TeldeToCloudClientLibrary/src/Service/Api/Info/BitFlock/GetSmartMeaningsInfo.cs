/*
 * Request carrying a required model string and an optional firmware string.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.BitFlock;

internal class GetSmartMeaningsInfo
{
    public required string Model { get; set; }
    public string? Firmware { get; set; }
}
