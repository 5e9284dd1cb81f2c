/*
 * Reply holding a user name, a user id and a nested UserFeatures object with two boolean flags.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.App;

using System;

public class HelloReturnInfo
{
    /// <summary>
    /// Features has no initializer, so it stays null until it is assigned.
    /// </summary>
    public UserFeatures Features { get; set; }
    public string UserName { get; set; }
    public Guid UserId { get; set; }

    public class UserFeatures
    {
        public bool Plus { get; set; }
        public bool DiskScanner { get; set; }
    }
}
