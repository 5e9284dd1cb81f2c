/*
 * Adds nothing to LinkComputerInfo, so it sends exactly the same fields under its own type.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.App;

using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Security;

internal class HelloInfo : LinkComputerInfo
{
}
