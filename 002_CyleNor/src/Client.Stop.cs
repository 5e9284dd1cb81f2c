namespace CyleNor
{
    public static partial class Client
    {
        /// <summary>
        /// Ends the connection and frees the clients; Controller keeps the stopped instance until the next Start,
        /// so Stopped handlers can still detach from it. sendShutdown tells the server first (ClientShutdown), and
        /// waitForAcknowledge waits briefly for its answer. Does nothing when not started.
        /// </summary>
        public static void Stop(bool waitForAcknowledge, bool sendShutdown)
        {
            lock (_lock)
            {
                if (!_isStarted)
                    return;

                if (_controller != null)
                {
                    _controller.SignalServer_Connected -= _controller_SignalServer_Connected;
                    _controller.Stop(waitForAcknowledge, sendShutdown);
                }
                _tlsV1Client?.Dispose();
                _websocketV1Client?.Dispose();
                _udpV1Client?.Dispose();
                _isStarted = false;

                Stopped?.Invoke(null, EventArgs.Empty);
            }
        }
    }
}
