/*
 * Service plug-in that creates the item event listener services on Start, then holds the calling
 * thread until Stop runs or the service shuts down. Stop disposes the listeners and wakes the
 * waiting thread. Start and Stop coordinate through a lock on the plug-in instance and the _status
 * field: Start loops while the status is Running, and Stop changes the status and pulses the
 * monitor.
 */
using System;
using System.Diagnostics;
using System.Threading;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Service;
using System.Collections.Generic;
using Nortavex.Business.Service.ItemFollowing;
using Nortavex.Business.Finance.FixedAssets;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Service
{
	/// <summary>
	/// Business Extensions Service PlugIn
	/// </summary>
	public class BusinessExtensionsServicePlugIn : IServicePlugIn
	{
		private BW2ServiceBase _service;
		private Application _application;
		private ServicePlugInStatus _status;

		private static readonly TraceSource ts = new TraceSource("Portal.Service");

		/// <summary>
		/// Listeners created in Start stay referenced here so that Stop can dispose them.
		/// </summary>
		private readonly List<IDisposable> eventListenerServices = new List<IDisposable>();

		void IServicePlugIn.Init(BW2ServiceBase service)
		{
			_service = service;
			_application = service.BW2Application;
		}

		void IServicePlugIn.JoinThreads()
		{ }

		string IServicePlugIn.Name => "Business Extensions Service Plugin";

		int IServicePlugIn.RestartDelay => 1000;

		void IServicePlugIn.Start()
		{
			_status = ServicePlugInStatus.Running;

			try
			{
				eventListenerServices.Add(new CreateSubscriptionEventListenerService(_application));
				eventListenerServices.Add(new ItemStatusSubscriptionEventListenerService(_application));
				eventListenerServices.Add(new ItemAssignmentEventListenerService(_application));

				// The fixed-asset listener is added only when the licence checker reports a
				// positive maximum for module 42.
				var clientCalsForModule = ClientLicenseChecker.Instance.GetMaxModuleCalsByModule(42);
				if (clientCalsForModule > 0) {
					eventListenerServices.Add(new FixedAssetTransactionEventListenerService(_application));
				}
			}
			catch (Exception ex)
			{
				// The failure is logged. Listeners added before it stay in the list and keep
				// running.
				ts.Error(ex, "Failed to start event listener service");
			}

			while (_status == ServicePlugInStatus.Running && !_service.Stopping)
			{
				lock (this)
				{
					// Wait releases the lock so that Stop can enter. It returns on Stop's Pulse or
					// after 5 seconds, and the loop then rechecks _status and _service.Stopping.
					Monitor.Wait(this, 5000, true);
				}
			}
			_status = ServicePlugInStatus.Stopped;
		}

		ServicePlugInStatus IServicePlugIn.Status => _status;

		string IServicePlugIn.StatusText => _status.ToString();

		void IServicePlugIn.Stop()
		{
			lock (this)
			{
              try
              {
                  foreach (var listener in eventListenerServices) {
				 listener.Dispose();
                  }
                  eventListenerServices.Clear();
              }
              catch
              {
              }

				if (_status == ServicePlugInStatus.NotInitialized)
				{
					_status = ServicePlugInStatus.Stopped;
				}
				else
				{
					_status = ServicePlugInStatus.Terminating;
				}
				Monitor.Pulse(this);
			}
		}
	}
}
