/*
 * Records where account details came from: the local service or the OAuth lookup.
 */
namespace TeldeTo.Cloud.TroubleshootCommands.Info;

internal enum AccountInfoSource
{
    LocalService,
    OAuth,
    Debug
}
