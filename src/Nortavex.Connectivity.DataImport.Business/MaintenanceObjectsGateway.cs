/*
 * Configures the shared Gateway import for maintenance objects by setting only the business object
 * GUID.
 */
using System;
using Portal = OblaTec.BW2Browser.Portal;

namespace Nortavex.Connectivity.DataImport
{
	public class MaintenanceObjectsGateway : Gateway, IGateway
	{
		public MaintenanceObjectsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
			: base(p, config, resolver, itemResolver)
		{
			this.m_BOGUID = Nortavex.Business.Constants.CustomerServices.Objects.MaintenanceObject.Guid;
		}
	}
}
