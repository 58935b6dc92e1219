/*
 * Adds two read-only integer properties to a service occurrence and fills them from the
 * object-service record it links to. OnCreate registers them with value 0. OnLayoutComplete starts
 * a lookup that queries in the background and writes the results back on the synchronization
 * context captured at the start.
 */
using System;
using System.Threading.Tasks;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Business.CustomerServices.MaintenanceRepair
{
	public class ServiceOccurrence : BusinessItem
	{
		//======================================================================================
		// PROPERTIES
		//======================================================================================
		private const string MaintenanceServicePropertyName = "Runtime_MaintenanceService_ID";
		private const string MaintenanceObjectPropertyName = "Runtime_MaintenanceObject_ID";
		private const string MaintenanceObjectServicePropertyName = "MaintenanceServiceOccurrence_MaintenanceObjectService_ID";

		/// <summary>
		/// A value of 0 means no link, so the database query is skipped.
		/// </summary>
		public long MaintenanceObjectServiceId => Properties[MaintenanceObjectServicePropertyName].ValueAsInt64;

		//======================================================================================
		// STANDARD METHODS
		//======================================================================================
		protected override void OnCreate()
		{
			base.OnCreate();
			Properties.Add(MaintenanceObjectPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
			Properties.Add(MaintenanceServicePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
		}

		protected override void OnLayoutComplete()
		{
			base.OnLayoutComplete();
			UpdateRuntimePropertiesAsync();
		}

		//======================================================================================
		// PRIVATE METHODS
		//======================================================================================
		private void UpdateRuntimePropertiesAsync()
		{
			// This runs on the calling thread, which must have a synchronization context;
			// otherwise FromCurrentSynchronizationContext throws.
			TaskScheduler scheduler = TaskScheduler.FromCurrentSynchronizationContext();
			// Written by the background task and read by the continuation, which runs only after
			// that task has finished.
			Table tObjectService = null;
			Task.Factory.StartNew(() =>
			{
				tObjectService = MaintenanceObjectServiceId == 0
					? null
					: Portal.GetTable(
						$@"SELECT MaintenanceObjectService_MaintenanceObject_ID
, MaintenanceObjectService_MaintenanceService_ID
FROM terpMaintenanceObjectsServices
WHERE MaintenanceObjectService_ID = {MaintenanceObjectServiceId}");
			}).ContinueWith((task) =>
			{
				// The item may be closed or detached while the query runs, and then the result is
				// discarded.
				if (IsClosed || Host == null)
				{
					return;
				}
				try
				{
					// The continuation runs even if the query task faulted, so a failed query
					// leaves this null and both properties reset to 0.
					if (tObjectService == null || tObjectService.RowCount == 0)
					{
						Properties[MaintenanceServicePropertyName].ManagedValue = 0;
						Properties[MaintenanceObjectPropertyName].ManagedValue = 0;
					}
					else
					{
						// Only the first row is read.
						Properties[MaintenanceObjectPropertyName].ManagedValue =
							tObjectService.GetValueAsInt64(0, "MaintenanceObjectService_MaintenanceObject_ID");
						Properties[MaintenanceServicePropertyName].ManagedValue =
							tObjectService.GetValueAsInt64(0, "MaintenanceObjectService_MaintenanceService_ID");
					}
				}
				catch (Exception ex)
				{
					// Errors while setting the properties are logged rather than rethrown.
					Portal.Trace.Log(ex, "Failed to update display properties");
				}
			}, scheduler);
		}
	}
}
