/*
 * Maps each group and personnel pair of a sales target to fake node ids for a grouped tree. Each
 * personnel target row gets its own group node id, and one person's rows under the same main group
 * share a single main-group id. When includeOther is set, target rows whose person has no
 * personnel target in that group fall into one catch-all node per group, with personnel -1.
 * Lookups resolve a target to its exact node, else to its group's -1 node, else null.
 */
namespace Nortavex.Business.ERP.SalesTargets.Aggregation
{    
    using System.Collections.Generic;
    using System.Linq;

    public class EmployeeAggregationNodeData
	{
		public long GroupId { get; private set; }
		public long MainGroupId { get; private set; }

		public long GroupFakeId { get; private set; }
		public long MainGroupFakeId { get; private set; }

		public long PersonnelId { get; private set; }

		public EmployeeAggregationNodeData(long mainGroupId, long groupId, long personnelId, 
			long groupFakeId, long mainGroupFakeId)
        {
			MainGroupId = mainGroupId;
            GroupId = groupId;
            PersonnelId = personnelId;
			GroupFakeId = groupFakeId;
			MainGroupFakeId = mainGroupFakeId;
        }
	}

    public class EmployeeAggregationStructure
    {
		private List<EmployeeAggregationNodeData> employeeAggregationNodes = new List<EmployeeAggregationNodeData>();

		public EmployeeAggregationStructure(IEnumerable<SalesTargetData> data, IEnumerable<SalesTargetPersonnelData> personnelData,
			FakeIdProvider idProvider, bool includeOther)
        {
            foreach (var person in personnelData)
            {
				// The main-group id is drawn before the group id. With the provider at 5, a
				// person's first node in a new main group gets main-group id 6 and group id 7.
				long mainGroupFakeId = GetOrCreateMainGroupFakeId(person.PersonnelId, person.MainGroupId, idProvider);

				employeeAggregationNodes.Add(new EmployeeAggregationNodeData(person.MainGroupId, person.GroupId, person.PersonnelId,
					idProvider.GetId(), mainGroupFakeId));
			}

			if (!includeOther)
			{
				return;
			}

			foreach (var target in data)
			{
				if (!employeeAggregationNodes.Where(x => x.PersonnelId == target.PersonnelId && x.GroupId == target.GroupId).Any())
				{
					// There is at most one -1 node per group; a group that already has one, or
					// that has a matching personnel node, adds nothing.
					if (!employeeAggregationNodes.Where(x => x.PersonnelId == -1 && x.GroupId == target.GroupId).Any())
					{
						long mainGroupFakeId = GetOrCreateMainGroupFakeId(-1, target.MainGroupId, idProvider);

						employeeAggregationNodes.Add(new EmployeeAggregationNodeData(target.MainGroupId, target.GroupId, -1,
							idProvider.GetId(), mainGroupFakeId));
					}
				}
			}           
        }

		private long GetOrCreateMainGroupFakeId(long personnelId, long mainGroupId, FakeIdProvider idProvider) 
		{
			var val = employeeAggregationNodes.Where(x => x.PersonnelId == personnelId && x.MainGroupId == mainGroupId).FirstOrDefault();
			if(val != null)
			{
				return val.MainGroupFakeId;
			}

			return idProvider.GetId();
		}

		public long? GetMainGroupFakeId(ISalesTargetGroupable target)
		{
			return GetNode(target.GroupId, target.PersonnelId)?.MainGroupFakeId;
		}

		public long? GetPersonnelId(ISalesTargetGroupable target)
		{
			return GetNode(target.GroupId, target.PersonnelId)?.PersonnelId;
		}

        public long? GetGroupFakeId(ISalesTargetGroupable target)
        {
            return GetNode(target.GroupId, target.PersonnelId)?.GroupFakeId;
        }

		private EmployeeAggregationNodeData GetNode(long groupId, long personnelId)
		{
			// SingleOrDefault throws if two nodes share the group and personnel, so personnel rows
			// must be unique per pair.
			var val = employeeAggregationNodes.Where(x => x.GroupId == groupId && x.PersonnelId == personnelId).SingleOrDefault();
			if (val != null)
			{
				return val;
			}
			else
			{
				var otherVal = employeeAggregationNodes.Where(x => x.GroupId == groupId && x.PersonnelId == -1).SingleOrDefault();
				if (otherVal != null)
				{
					return otherVal;
				}
			}

			return null;
		}

	}
}
