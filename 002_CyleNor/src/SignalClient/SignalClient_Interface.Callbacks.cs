using System;
using CyleNor.Info;
using CyleNor.SignalClient.Settings;

namespace CyleNor.SignalClient;

/// <summary>
/// Contains the callbacks that the <see cref="SignalClient"/> will call to notify the application of various events that may occur during
/// the operation of the signaling client.
/// </summary>
public class Callbacks
{
    /// <summary>
    /// The CloudStorableObject has changed and should be reloaded.
    /// <para>
    /// ⚠️ This callback is made from the context of the <see cref="SignalClient"/>, and should not not performed work.
    /// Queue the work to be executed asynchronously, to prevent stalling up the <see cref="SignalClient"/>.
    /// </para>
    /// </summary>
    public Action<Guid /* StorableObjectId */, ulong /* Generation */>? CloudStorableObject_Changed;

    /// <summary>
    /// The CloudStorableKeyedObject has changed and should be reloaded.
    /// <para>
    /// ⚠️ This callback is made from the context of the <see cref="SignalClient"/>, and should not not performed work.
    /// Queue the work to be executed asynchronously, to prevent stalling up the <see cref="SignalClient"/>.
    /// </para>
    /// </summary>
    public Action<byte[] /* StorableKey */, ulong /* Generation */>? CloudStorableKeyedObject_Changed;

    /// <summary>
    /// The application-level CloudStorableObjects have changed and should be reloaded.
    /// <para>
    /// ⚠️ This callback is made from the context of the <see cref="SignalClient"/>, and should not not performed work.
    /// Queue the work to be executed asynchronously, to prevent stalling up the <see cref="SignalClient"/>.
    /// </para>
    /// </summary>
    public Action<CloudStorableObjectChangeTypes>? CloudStorableObjects_Changed;

    /// <summary>
    /// The application has been disconnected from the Cloud Signal web application.
    /// </summary>
    public Action? App_Disconnected;

    /// <summary>
    /// The application has been seen on the web by the Cloud Signal web application.
    /// </summary>
    public Action? App_SeenOnWeb;

    /// <summary>
    /// The application has been unseen on the web by the Cloud Signal web application for some time longer than the offline-threshold.
    /// </summary>
    public Action? App_NotSeenOnWeb;

    /// <summary>
    /// The application has been seen on the web dashboard in the last minute.
    /// </summary>
    public Action? App_SeenOnWebDashboard;

    /// <summary>
    /// The application has not been seen on the web dashboard in the last minute.
    /// </summary>
    public Action? App_NotSeenOnWebDashboard;

    #region Signal Server

    /// <summary>
    /// Raised when the connection to the signal server is established.
    /// </summary>
    public Action? SignalServer_Connected;

    /// <summary>
    /// Raised when the connection to the signal server is lost.
    /// </summary>
    public Action? SignalServer_Disconnected;

    /// <summary>
    /// Receives the new count of reliable messages that could not be delivered.
    /// </summary>
    public Action<ulong>? SignalServer_ReliableUndeliverableCountChanged;

    /// <summary>
    /// Called with the PersistentInfo the application should store so it can be returned by
    /// SignalServer_LoadPersistentSettings later.
    /// </summary>
    public Action<PersistentInfo>? SignalServer_SavePersistentSettings;

    /// <summary>
    /// Supplies the PersistentInfo previously saved through SignalServer_SavePersistentSettings; it
    /// is a Func, so the application provides the value rather than just being notified.
    /// </summary>
    public Func<PersistentInfo>? SignalServer_LoadPersistentSettings;

    #endregion // Signal Server

}
