/*
 * When a record with an ID of zero is created, its maintenance object and case fields are
 * pre-filled from values held in Properties.
 */
namespace Nortavex.Business.CustomerServices.MaintenanceRepair
{
	using OblaTec.BusinessSuite;

	public class MaintenanceObjectCounter : BusinessSuiteBase
	{
		protected override void OnCreate()
		{
			base.OnCreate();

			if (this.ID == 0)
			{
				this.TrySetDefaultValue("MaintenanceObject_ID;Case_MaintenanceObject_ID", this.Properties["MaintenanceObjectCounter_MaintenanceObject_ID"]);
				this.TrySetDefaultValue("Case_ID", this.Properties["MaintenanceObjectCounter_Case_ID"]);
			}
		}
	}
}
