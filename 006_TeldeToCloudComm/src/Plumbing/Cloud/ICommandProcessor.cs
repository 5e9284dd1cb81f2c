/*
 * Single-method contract that takes the arguments of one cloud command event.
 */
#nullable enable

using TeldeTo.Cloud.ClientLibrary.Service;

namespace TeldeTo.Cloud.Comm.Plumbing.Cloud;

public interface ICommandProcessor
{
    void ProcessCommand(CommandsService.CommandEventArgs commandArgs);
}
