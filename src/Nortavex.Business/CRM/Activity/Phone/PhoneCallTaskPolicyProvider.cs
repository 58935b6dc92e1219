/*
 * Turns loaded phone call events into one task policy per caller number. GetEventsGrouped buckets
 * events by exact CallerNumber string and keeps input order within a bucket. GetPolicy then
 * decides for each bucket.
 */
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business;

namespace Nortavex.Business.CRM.Activity.Phone
{
	public class PhoneCallTaskPolicyProvider : IPhoneCallTaskPolicyProvider
	{
		public IEnumerable<IPhoneCallTaskPolicy> GetPolicies(IEnumerable<PhoneCallEvent> events)
		{
			var policies = new List<IPhoneCallTaskPolicy>();
			foreach (var eventGroup in GetEventsGrouped(events))
			{
				policies.Add(GetPolicy(eventGroup));
			}

			return policies;
		}

		protected virtual IEnumerable<IEnumerable<PhoneCallEvent>> GetEventsGrouped(IEnumerable<PhoneCallEvent> events)
		{
			var dict = new Dictionary<string, List<PhoneCallEvent>>();
			foreach (var evt in events)
			{
				// Grouping compares the exact string, so the same number written in two forms
				// lands in two groups.
				if (!dict.ContainsKey(evt.CallerNumber))
				{
					dict.Add(evt.CallerNumber, new List<PhoneCallEvent>());
				}
				dict[evt.CallerNumber].Add(evt);
			}

			return dict.Values;
		}

		protected virtual IPhoneCallTaskPolicy GetPolicy(IEnumerable<PhoneCallEvent> events)
		{
			// No task is created when the registry switch is off, or when any event in the group
			// was Taken.
			if (!Constants.Activities.Registry.CreateTaskForMissedCall.Value) return new PhoneCallTaskPolicy.DoNotCreateTaskPolicy(events);

			if (events.Any(x => x.EventType == PhoneCallEventType.Taken)) return new PhoneCallTaskPolicy.DoNotCreateTaskPolicy(events);
			// Example: untaken events at 10:02 and 10:00 give a task built from the 10:00 event,
			// while both events stay with the policy.
			return new PhoneCallTaskPolicy.CreateTaskPolicy(events, events.OrderBy(x => x.Date).First());
		}
	}
}
