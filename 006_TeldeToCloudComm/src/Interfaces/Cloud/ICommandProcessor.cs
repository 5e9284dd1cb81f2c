/*
 * Declares one handler for command event arguments from the client library's commands service.
 */
using TeldeTo.Cloud.ClientLibrary.Service;

namespace TeldeTo.Cloud.Comm.Interfaces.Cloud
{
    public interface ICommandProcessor
    {
        void ProcessCommand(CommandsService.CommandEventArgs commandArgs);
    }
}
