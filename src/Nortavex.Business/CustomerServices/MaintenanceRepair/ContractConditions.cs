/*
 * Holds one contract's identifiers and three flags saying whether material, labor and expense
 * costs are covered; it has no logic.
 */
namespace Nortavex.Business.CustomerServices.MaintenanceRepair
{
	public class ContractConditions
	{
		public long ContractId { get; set; }

		public long ProjectId { get; set; }

		public int ContractNumber { get; set; }

		public bool MaterialCostsCovered { get; set; }

		public bool LaborCostsCovered { get; set; }

		public bool ExpensesCovered { get; set; }
	}
}
