/*
 * Public configuration object that hosts reach through Main.Setup. Setting ReleaseChannel rewrites
 * the signal server host list in CyleNor.Client.Settings. The store synchronization settings are
 * created on first access. The events let the host react to connection, update, command and
 * synchronization milestones; the internal On methods raise them to whatever handlers are
 * attached.
 */
using System;
using System.IO;

namespace TeldeTo.Cloud.ClientLibrary
{
	public class Setup
	{
		private ReleaseChannels _releaseChannel;
		private Service.StoreSynchronization.ISettingsSetup _storeSynchronization;

		public ReleaseChannels ReleaseChannel
		{
			get => _releaseChannel;
			set
			{
				// Only BETA and DEV change the host list. Choosing RELEASE leaves whatever list is
				// already set, so setting BETA and then RELEASE keeps the beta host.
				_releaseChannel = value;

				//When set, automatically adjust the various settings for the specific release channel.
				switch (value)
				{
					case ReleaseChannels.BETA:
						CyleNor.Client.Settings.SignalServerHosts = new System.Net.DnsEndPoint[] { new System.Net.DnsEndPoint("beta-live.signal.example", 34160) };
						break;
					case ReleaseChannels.DEV:
						CyleNor.Client.Settings.SignalServerHosts = new System.Net.DnsEndPoint[] { new System.Net.DnsEndPoint("dev-live.signal.example", 34160) };
						break;
				}
			}
		}
		public Service.StoreSynchronization.ISettingsSetup StoreSynchronization
		{
			get
			{
				// Created lazily and then reused, so every caller configures the same instance
				// through the interface; there is no setter to replace it.
				if (_storeSynchronization == null)
					_storeSynchronization = new Service.StoreSynchronization.Settings();
				return _storeSynchronization;
			}
		}
		public TimeSpan WaitForInternet { get; set; } = TimeSpan.FromMinutes(2);

		public bool RestartServiceAfterInitialConnection { get; set; }

		public DirectoryInfo DataProtectionCertificateDirectory { get; set; }

		public event EventHandler<RestartServiceEventArgs> Connected_RestartService;
		/// <summary>
		/// With no handler attached, the null-conditional makes raising the event a no-op.
		/// </summary>
		internal void OnConnected_RestartService(RestartServiceEventArgs ea) => Connected_RestartService?.Invoke(this, ea);

		public class RestartServiceEventArgs : EventArgs
		{
			public bool RestartQueued { get; set; }
		}

		public event EventHandler<InstallingUpdateEventArgs> Update_Installing;
		internal virtual void OnUpdate_Installing(InstallingUpdateEventArgs ea) => Update_Installing?.Invoke(this, ea);

		public class InstallingUpdateEventArgs : EventArgs
		{
			public bool DelayInstallation { get; set; }
		}

		public event EventHandler<EventArgs> Update_Installed;
		internal virtual void OnUpdate_Installed(EventArgs ea) => Update_Installed?.Invoke(this, ea);

		public event EventHandler<EventArgs> Update_Uninstalled;
		internal virtual void OnUpdate_Uninstalled(EventArgs ea) => Update_Uninstalled?.Invoke(this, ea);

		public event EventHandler<Service.CommandsService.CommandEventArgs> Command_Received;
		internal virtual void OnCommand_Received(Service.CommandsService.CommandEventArgs ea) => Command_Received?.Invoke(this, ea);

		public event EventHandler<EventArgs> StoreSynchronization_FullyStarted;
		internal virtual void OnStoreSynchronization_FullyStarted(EventArgs ea) => StoreSynchronization_FullyStarted?.Invoke(this, ea);

		public enum ReleaseChannels
		{
			RELEASE,
			BETA,
			DEV,
		}
	}
}
