/*
 * Bundles the sales target rows, the personnel target rows and the id provider that already
 * numbered the personnel rows, so later aggregation steps keep drawing ids from the same sequence.
 */
namespace Nortavex.Business.ERP.SalesTargets.Aggregation
{
	using System.Collections.Generic;
	
	public class AggregationData
	{	
		public readonly IEnumerable<SalesTargetPersonnelData> PersonnelData;
		public readonly IEnumerable<SalesTargetData> Data;
		public readonly FakeIdProvider IdProvider;

		public AggregationData(
			IEnumerable<SalesTargetPersonnelData> personnelData, 
			IEnumerable<SalesTargetData> data,
			FakeIdProvider idProvider)
		{
			PersonnelData = personnelData;
			Data = data;
			IdProvider = idProvider;
		}
	}
}
