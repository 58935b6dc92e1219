/*
 * Builds one catch-all "other" node per distinct group in the target rows, each with a fake id
 * from the shared provider, and records which personnel ids belong in it. A target row goes to its
 * group's other node when its personnel id is 0, or when no personnel target row exists for the
 * same group and person. Lookups index the dictionary directly, so a group id missing from the
 * target rows throws KeyNotFoundException.
 */
namespace Nortavex.Business.ERP.SalesTargets.Aggregation
{
	using System;
	using System.Collections.Generic;
	using System.Linq;

	public class OtherNodeAggregationData
    {
		private readonly Dictionary<long, OtherNodeData> GroupToOtherNode = new Dictionary<long, OtherNodeData>();

		public OtherNodeAggregationData(IEnumerable<SalesTargetData> data, IEnumerable<SalesTargetPersonnelData> personnelData,
			FakeIdProvider idProvider)
        {
			GroupToOtherNode = new Dictionary<long,OtherNodeData>();
			var groupIds = data.Select(x => x.GroupId).Distinct();
			foreach(var groupId in groupIds)
            {
				GroupToOtherNode.Add(groupId, new OtherNodeData(groupId, idProvider.GetId()));
            }

			foreach (var target in data)
            {
				if(target.PersonnelId == 0 || !personnelData.Where(x => x.GroupId == target.GroupId && x.PersonnelId == target.PersonnelId).Any())
				{
					AddPersonToOtherNode(target.PersonnelId, target.GroupId);
				}
			}
		}

		public bool IsPersonnelInOtherGroupNode(long personnelId, long groupId)
		{
			return GroupToOtherNode[groupId].GetPersonnel().Contains(personnelId);
		}

		public long GetOtherNodeIdInGroup(long groupId)
		{
			return GroupToOtherNode[groupId].FakeId;
		}

		private void AddPersonToOtherNode(long personnelId, long groupId)
		{
			GroupToOtherNode[groupId].AddPersonnel(personnelId);
		}

		public IEnumerable<OtherNodeData> GetOtherNodes()
		{
			return GroupToOtherNode.Values;
		}
	}

	public class OtherNodeData
	{
		public long GroupId { get; private set; }
		public long FakeId { get; private set; }
		private readonly List<long> Personnel;

		public OtherNodeData(long groupId, long fakeId)
        {
			GroupId = groupId;
			FakeId = fakeId;
			Personnel = (new List<long>());
		}

		public void AddPersonnel(long personnelId)
        {
			// Duplicates are skipped, so each person appears once per node however many target
			// rows map there.
			if (!Personnel.Contains(personnelId))
			{
				Personnel.Add(personnelId);
			}
        }

		public IEnumerable<long> GetPersonnel()
        {
			return Personnel;
        }

	}
}
