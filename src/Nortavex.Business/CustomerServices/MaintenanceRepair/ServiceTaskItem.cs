/*
 * Keeps a maintenance task item's unit in step with its product. When the product property
 * changes, the unit is set to that product's unit.
 */
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.CustomerServices.MaintenanceRepair
{
	public class ServiceTaskItem : BusinessSuiteBase
	{
		private const string ProductPropertyName = @"MaintenanceTaskItem_Product_ID";

		protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
		{
			base.OnPropertyChanged(sender, OldValue);
			var propertyName = sender.Name;

			switch (propertyName)
			{
				case ProductPropertyName:
					{
						// The cache lookup is skipped for product 0, so clearing the product also
						// sets the unit to 0.
						var unitId = sender.ValueAsInt64 != 0
							? Portal.Cache.GetItemID(sender.ValueAsInt64, @"[{Product_Unit_ID}]")
							: 0;

						Properties[@"MaintenanceTaskItem_Unit_ID"].Value = unitId;
					}
					break;
			}
		}
	}
}
