/*
 * Request carrying a vendor id, a product id and a revision as three strings.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.BitFlock;

internal class LookupUsbPassthroughMethodInfo
{
    public string VendorId { get; set; }
    public string ProductId { get; set; }
    public string Revision { get; set; }
}
