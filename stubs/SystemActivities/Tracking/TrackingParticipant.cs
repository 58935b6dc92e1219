// Stand-in for System.Activities.Tracking (not in Mono): receives the tracking records of the
// workflows it is an extension of, filtered by its profile's queries (no profile: every record,
// with all arguments and variables).
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace System.Activities.Tracking
{
	public abstract class TrackingParticipant
	{
		public virtual TrackingProfile TrackingProfile { get; set; }

		protected internal abstract void Track(TrackingRecord record, TimeSpan timeout);

		internal void Receive(TrackingRecord record)
		{
			var profile = TrackingProfile;
			if (profile == null)
			{
				Track(record, TimeSpan.MaxValue);
				return;
			}
			if (record is ActivityStateRecord state)
			{
				var query = profile.Queries.OfType<ActivityStateQuery>().FirstOrDefault(q =>
					(q.ActivityName == "*" || q.ActivityName == state.Activity.Name) && (q.States.Contains("*") || q.States.Contains(state.State)));
				if (query != null)
					Track(state.Filter(query), TimeSpan.MaxValue);
			}
			else if (record is WorkflowInstanceRecord instance)
			{
				if (profile.Queries.OfType<WorkflowInstanceQuery>().Any(q => q.States.Contains("*") || q.States.Contains(instance.State)))
					Track(record, TimeSpan.MaxValue);
			}
			else if (profile.Queries.OfType<CustomTrackingQuery>().Any())
			{
				// Any custom tracking query lets every other record through, whatever its Name and
				// ActivityName. The real participant matches custom records against both, and its
				// profile has further query kinds, such as bookmark and fault queries, that this
				// stub lacks.
				Track(record, TimeSpan.MaxValue);
			}
		}
	}

	public class TrackingProfile
	{
		public string Name { get; set; }

		public Collection<TrackingQuery> Queries { get; } = new Collection<TrackingQuery>();
	}

	public abstract class TrackingQuery
	{
	}

	public sealed class ActivityStateQuery : TrackingQuery
	{
		public string ActivityName { get; set; } = "*";

		public Collection<string> States { get; } = new Collection<string>();

		public Collection<string> Arguments { get; } = new Collection<string>();

		public Collection<string> Variables { get; } = new Collection<string>();
	}

	public sealed class WorkflowInstanceQuery : TrackingQuery
	{
		public Collection<string> States { get; } = new Collection<string>();
	}

	public sealed class CustomTrackingQuery : TrackingQuery
	{
		public string Name { get; set; } = "*";

		public string ActivityName { get; set; } = "*";
	}

	public abstract class TrackingRecord
	{
		protected TrackingRecord(Guid instanceId)
		{
			InstanceId = instanceId;
		}

		public Guid InstanceId { get; }
	}

	public static class ActivityStates
	{
		public const string Executing = "Executing";
		public const string Closed = "Closed";
		public const string Canceled = "Canceled";
		public const string Faulted = "Faulted";
	}

	public static class WorkflowInstanceStates
	{
		public const string Started = "Started";
		public const string Idle = "Idle";
		public const string Completed = "Completed";
		public const string Canceled = "Canceled";
		public const string Terminated = "Terminated";
		public const string Aborted = "Aborted";
		public const string Persisted = "Persisted";
		public const string Unloaded = "Unloaded";
		public const string Resumed = "Resumed";
	}

	public sealed class ActivityInfo
	{
		internal ActivityInfo(ActivityInstance instance)
		{
			Id = instance.Activity.Id;
			Name = instance.Activity.DisplayName;
			TypeName = instance.Activity.GetType().FullName;
			InstanceId = instance.Id;
		}

		public string Id { get; }

		public string Name { get; }

		public string TypeName { get; }

		public string InstanceId { get; }

		public override string ToString() => Name;
	}

	public sealed class ActivityStateRecord : TrackingRecord
	{
		internal ActivityStateRecord(Guid instanceId, ActivityInfo activity, string state, IDictionary<string, object> arguments, IDictionary<string, object> variables)
			: base(instanceId)
		{
			Activity = activity;
			State = state;
			Arguments = arguments;
			Variables = variables;
		}

		public ActivityInfo Activity { get; }

		public string State { get; }

		public IDictionary<string, object> Arguments { get; }

		public IDictionary<string, object> Variables { get; }

		/// <summary>The record with only the arguments and variables the query asks for ("*" for all).</summary>
		internal ActivityStateRecord Filter(ActivityStateQuery query)
		{
			return new ActivityStateRecord(InstanceId, Activity, State,
				Arguments.Where(a => query.Arguments.Contains("*") || query.Arguments.Contains(a.Key)).ToDictionary(a => a.Key, a => a.Value),
				Variables.Where(v => query.Variables.Contains("*") || query.Variables.Contains(v.Key)).ToDictionary(v => v.Key, v => v.Value));
		}
	}

	public sealed class WorkflowInstanceRecord : TrackingRecord
	{
		public WorkflowInstanceRecord(Guid instanceId, string activityDefinitionId, string state)
			: base(instanceId)
		{
			ActivityDefinitionId = activityDefinitionId;
			State = state;
		}

		public string ActivityDefinitionId { get; }

		public string State { get; }
	}
}
