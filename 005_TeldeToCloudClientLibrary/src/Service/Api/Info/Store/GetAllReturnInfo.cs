/*
 * Reply listing typed stored entries; both the sequence and any item in it may be null.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.Store;
using System.Collections.Generic;

internal class GetAllReturnInfo
{
    public IEnumerable<CloudStorableTypedInfo?>? CloudStorables { get; set; }
}
