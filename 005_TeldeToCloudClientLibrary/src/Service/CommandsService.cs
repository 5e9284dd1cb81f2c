/*
 * Hands commands received from the SignalClient controller to the application's handler and
 * reports each outcome back with a CommandComplete packet. The controller's event only enqueues; a
 * dedicated background thread drains the queue in order and calls Main.Setup.OnCommand_Received.
 * Each dequeued command gets one CommandComplete send attempt: an error if the handler threw or
 * never called SetCompleted, otherwise its result. Subscriptions follow Client start and stop, and
 * disposal wakes the worker so it can exit.
 */
using TeldeTo.Cloud.ClientLibrary.Extensions;
using TeldeTo.Cloud.ClientLibrary.Info;
using Serilog;
using CyleNor.Info.Packets;
using System;
using System.Collections.Generic;
using System.Threading;
using CyleNor;
using BelviRo.Disposable;

namespace TeldeTo.Cloud.ClientLibrary.Service
{
    public class CommandsService : IDisposableSafe
    {
        static ILogger _trace = Log.ForContext<CommandsService>();

        Thread? _processCommandsThread;

        DisposableSafe _disposable;
        /// <summary>
        /// Auto-reset means several Sets before the worker wakes collapse into one wake-up, which
        /// is why the worker drains the whole queue each time.
        /// </summary>
        EventWaitHandle _processCommandsEvent = new EventWaitHandle(false, EventResetMode.AutoReset);
        Queue<CyleNor.SignalClient.Controller.CommandEventArgs> _commands = new();
        object _commandsLock = new object();

        /// <summary>
        /// Subscribes to the controller straight away only if the client is already running;
        /// otherwise Client_Started does it later.
        /// </summary>
        internal CommandsService()
        {
            _disposable = new(this);

            Client.Started += Client_Started;
            Client.Stopped += Client_Stopped;

            if (Client.IsStarted)
                Client.Controller.Command_Received += Controller_Command_Received;

            _processCommandsThread = new(ProcessCommands);
            _processCommandsThread.IsBackground = true;
            _processCommandsThread.Start();
        }

        /// <summary>
        /// Unsubscribing first keeps a single subscription when the client starts after the
        /// constructor has already subscribed.
        /// </summary>
        private void Client_Started(object? sender, EventArgs e)
        {
            Client_Stopped(sender, e);
            Client.Controller.Command_Received += Controller_Command_Received;
        }

        private void Client_Stopped(object? sender, EventArgs e)
        {
            Client.Controller.Command_Received -= Controller_Command_Received;
        }

        /// <summary>
        /// Runs on the controller's thread. Enqueue and signal are done under the same lock the
        /// worker dequeues under.
        /// </summary>
        private void Controller_Command_Received(object? sender, CyleNor.SignalClient.Controller.CommandEventArgs e)
        {
            lock (_commandsLock)
            {
                _commands.Enqueue(e);
                _processCommandsEvent.Set();
            }
        }

        /// <summary>
        /// Commands are handled one at a time in arrival order, so a slow handler delays every
        /// later command.
        /// </summary>
        private void ProcessCommands()
        {
            while (true)
            {
                _processCommandsEvent.WaitOne();
                // Checked only after a wake-up; DisposeManaged sets the event so this check is
                // reached.
                if (_disposable.IsDisposed)
                    return;

                CyleNor.SignalClient.Controller.CommandEventArgs? command;
                // Loops until a dequeue finds the queue empty, covering commands that arrived
                // while earlier ones were being processed.
                do
                {
                    lock (_commandsLock)
                    {
                        command = _commands.Count > 0 ? _commands.Dequeue() : null;
                    }

                    if (command != null)
                        ProcessCommand(command);
                } while (command != null);
            }
        }

        /// <summary>
        /// The handler reports success by calling SetCompleted on the wrapper. A send failure in
        /// any branch is only logged.
        /// </summary>
        private void ProcessCommand(CyleNor.SignalClient.Controller.CommandEventArgs command)
        {
            var commandEventArgs = new CommandEventArgs(command);

            try
            {
                Main.Setup.OnCommand_Received(commandEventArgs);
            }
            catch (Exception ex)
            {
                _trace.Warning(ex, "Command handler error processing command {commandName}.", command.Name);

                // A handler exception becomes a serialized CommandErrorInfo, and no result is
                // sent.
                var commandCompletePacket = new CommandCompletePacketInfo
                {
                    Id = command.Id,

                    ResultErrorBson = new CommandErrorInfo(ex).ToBsonBytes()
                };
                if (!Client.Controller.TrySendPacket(commandCompletePacket))
                    _trace.Warning("Could not send CommandComplete (Id={Id}).", command.Id);
                return;
            }

            if (commandEventArgs.IsCompleted)
            {
                var commandCompletePacket = new CommandCompletePacketInfo
                {
                    Id = command.Id,

                    ResultBson = commandEventArgs.CommandResult?.ToBsonBytes() ?? []
                };
                if (!Client.Controller.TrySendPacket(commandCompletePacket))
                {
                    _trace.Warning("Could not send CommandComplete (Id={Id}).", command.Id);
                    return;
                }
            }
            else
            {
                // A handler that returns without calling SetCompleted is answered with a "Command
                // not understood" error.
                _trace.Warning("Command handler failed to complete command {commandName}.", command.Name);

                var commandCompletePacket = new CommandCompletePacketInfo
                {
                    Id = command.Id,

                    ResultErrorBson = new CommandErrorInfo(new Exception("Command not understood (App may need to be updated).")).ToBsonBytes()
                };
                if (!Client.Controller.TrySendPacket(commandCompletePacket))
                    _trace.Warning("Could not send CommandComplete (Id={commandId}).", command.Id);
            }
        }

        #region Protected methods and overrides

        public void Dispose()
        {
            _disposable.Dispose();
        }

        public void DisposeManaged()
        {
            // Wakes the worker thread so it can see IsDisposed and return.
            _processCommandsEvent.Set();
            Client.Controller?.Command_Received -= Controller_Command_Received;
        }

        public void DisposeNative()
        {
        }

        /// <summary>
        /// The handler-facing view of a command. IsCompleted and CommandResult can only be set
        /// through SetCompleted from outside this assembly.
        /// </summary>
        public class CommandEventArgs : EventArgs
        {
            public string CommandName { get; set; }
            public object? CommandOptions { get; set; }
            public bool IsCompleted { get; internal set; }
            internal object? CommandResult { get; set; }

            internal CommandEventArgs(CyleNor.SignalClient.Controller.CommandEventArgs signalCommand)
            {
                CommandName = signalCommand.Name;
                CommandOptions = signalCommand.Options;
            }

            public void SetCompleted(object? result = null)
            {
                IsCompleted = true;
                CommandResult = result;
            }
        }

        #endregion
    }
}
