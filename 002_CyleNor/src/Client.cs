/*
 * Owns the process-wide signalling stack. Start builds one UDP client and TLS and websocket
 * clients that wrap it. The two wrappers are registered back on the UDP client as signal senders,
 * and a Controller over all three is then started. Everything runs under _lock, and the _isStarted
 * flag makes a second Start a no-op. A NetworkReset receive error from the current UDP client
 * leads to a throttled Restart, which calls Stop and then Start with the stored Callbacks.
 * Persistent settings are loaded through the callbacks at start and saved each time the controller
 * reports a signal-server connection.
 */
using Serilog;
using Serilog.Core;
using Serilog.Events;
using CyleNor.SignalClient;
using BelviRo.Actions;
using System.Net.Sockets;
using CyleNor.Signal.Udp;
using CyleNor.SignalClient.Udp;
using CyleNor.SignalClient.Tcp;
using CyleNor.Signal.Udp.Plumbing;

namespace CyleNor
{
    public static partial class Client
    {
        private static readonly ILogger _logging = Log.ForContext(typeof(Client));

        /// <summary>
        /// The maximum amount of bytes to buffer for a websocket message
        /// that cannot be decoded in order to find the message boundary.
        /// 
        /// If more bytes than this value is received without a message
        /// boundary being found, then the connection is dropped and reset.
        /// </summary>
        const int TcpMaxUndecodableBufferSize = 2097152;

        /// <summary>
        /// Guards Start and Restart. A C# lock is re-entrant on the same thread, which is what lets
        /// Restart call Start while it already holds this lock.
        /// </summary>
        static object _lock = new object();
        static bool _isStarted = false;
        public static bool IsStarted => _isStarted;

        static UdpV1SignalClient? _udpV1Client;
        static TlsV1SignalClient? _tlsV1Client;
        static WebsocketV1SignalClient? _websocketV1Client;
        static Controller? _controller;
        static Firewall? _firewall;

        public static Settings Settings = new();
        internal static Callbacks Callbacks = new();

        internal static TlsV1SignalClient? TlsV1Client => _tlsV1Client;
        internal static WebsocketV1SignalClient? WebsocketV1Client => _websocketV1Client;
        public static Controller? Controller => _controller;

        public static event EventHandler? Started;
        public static event EventHandler? Stopped;

        public static void Start(Callbacks callbacks)
        {
            lock(_lock)
            {
                if (_isStarted)
                    return;

                // Firewall errors are only logged, so start-up continues without the rules.
                if (OperatingSystem.IsWindows())
                {
                    _firewall = new();
                    try
                    {
                        _firewall.AddRules();
                    }
                    catch (Exception ex)
                    {
                        _logging.Warning(ex, "Error adding firewall rules.");
                    }
                }

                Callbacks = callbacks;

                // Without the load callback, Settings.Persistent keeps whatever it held before,
                // including values from an earlier start.
                if (callbacks.SignalServer_LoadPersistentSettings != null)
                    Settings.Persistent = callbacks.SignalServer_LoadPersistentSettings.Invoke();

                _udpV1Client = new();
                // Both TCP-based clients share the same UDP client and the same 2 MiB cap on
                // buffered bytes that cannot be decoded.
                _tlsV1Client = new(_udpV1Client, TcpMaxUndecodableBufferSize);
                _websocketV1Client = new(_udpV1Client, TcpMaxUndecodableBufferSize);
                _udpV1Client.RegisterSignalSenders(
                    [
                        _tlsV1Client,
                        _websocketV1Client,
                    ]
                );
                _controller = new(_udpV1Client, _tlsV1Client, _websocketV1Client);
                // NoProbeMtu is copied only here, so a later change to Settings.NoProbeMtu reaches
                // a controller only after a restart builds a new one.
                _controller.NoProbeMtu = Settings.NoProbeMtu;
                _controller.SignalServer_Connected += _controller_SignalServer_Connected;

                // The flag is set before the controller starts and before Started fires. Handlers
                // of Started run while _lock is still held.
                _isStarted = true;
                
                _controller.Start();

                Started?.Invoke(null, new());

                UdpSignal.OnReceiveSocketError.AttachListener(_udpV1Client, _udpV1Client, OnReceiveSocketError);
            }            
        }

        static void _controller_SignalServer_Connected(object? sender, EventArgs e)
        {
            try
            {
                Callbacks.SignalServer_SavePersistentSettings?.Invoke(Settings.Persistent);
            }
            catch (Exception ex)
            {
                _logging.Warning(ex, "Error saving persistent settings on connected.");
            }
        }

        static void OnReceiveSocketError(UdpSignal.ReceiveSocketErrorMessageArgs ma)
        {
            // Ignores errors raised for any UDP client other than the current one, such as an
            // instance replaced by a restart.
            if (ma.Sender != _udpV1Client)
                return;

            if (ma.SocketError == SocketError.NetworkReset)
            {
                _logging.Warning("Network reset, will restart client...");
                _restartAction.CallThrottled();
            }
        }

        /// <summary>
        /// Reset errors go through CallThrottled on this action rather than calling Restart
        /// directly, so a burst of errors is throttled by it.
        /// </summary>
        static RepeatableAction _restartAction = new(Restart, TimeSpan.FromSeconds(5), TimeSpan.FromSeconds(30));

        static void Restart()
        {
            try
            {
                _logging.Information("Restarting client...");

                lock(_lock)
                {
                    // If Stop ran between the reset error and this throttled call, the client
                    // stays stopped instead of being revived.
                    if (!_isStarted)
                        return;

                    // Stop and Start run inside one lock scope, so no other Start or Restart can
                    // slip in between them. An exception from either one is logged by the catch
                    // below.
                    Stop(false, false);
                    Start(Callbacks);
                }

                _logging.Information("Client restarted.");
            }
            catch (Exception ex)
            {
                _logging.Warning(ex, "Error restarting client.");
            }
        }
    }
}
