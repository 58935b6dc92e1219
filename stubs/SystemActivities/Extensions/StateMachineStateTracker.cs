// Stand-in for Microsoft.Activities.Extensions (no registry serves it): follows the state a
// state machine is in, and saves it with the workflow instance so a loaded instance knows it too.
using System;
using System.Activities;
using System.Activities.Persistence;
using System.Activities.Statements;
using System.Activities.Statements.Tracking;
using System.Activities.Tracking;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Activities.Extensions.Tracking
{
	public class StateMachineStateTracker : TrackingParticipant
	{
		internal static readonly XName CurrentStateName = XName.Get("CurrentState", "urn:schemas-microsoft-com:Microsoft.Activities.Extensions/StateTracker");

		private readonly Activity definition;
		private State state;

		public StateMachineStateTracker(Activity definition)
		{
			this.definition = definition;
		}

		/// <summary>A tracker for the workflow the application runs; the caller adds it to the extensions.</summary>
		public static StateMachineStateTracker Attach(WorkflowApplication workflowApplication)
		{
			return new StateMachineStateTracker(DefinitionOf(workflowApplication));
		}

		private static Activity DefinitionOf(WorkflowApplication application) =>
			application.Definition;

		/// <summary>The name of the state the machine is in; null before it entered one.</summary>
		public string CurrentState => state?.DisplayName;

		/// <summary>The transitions out of the current state.</summary>
		public IEnumerable<Transition> Transitions => state?.Transitions ?? Enumerable.Empty<Transition>();

		/// <summary>The names of the states the current state's transitions lead to.</summary>
		public IEnumerable<string> PossibleTransitions => Transitions.Select(t => t.To?.DisplayName).Where(n => n != null).Distinct();

		protected internal override void Track(TrackingRecord record, TimeSpan timeout)
		{
			if (record is StateMachineStateRecord stateRecord)
				state = stateRecord.State;
		}

		internal void Restore(string stateName)
		{
			state = stateName == null ? null : StateMachines(definition).SelectMany(m => m.AllStates).FirstOrDefault(s => s.DisplayName == stateName);
		}

		private static IEnumerable<StateMachine> StateMachines(Activity activity)
		{
			if (activity == null)
				yield break;
			WorkflowInspectionServices.CacheMetadata(activity);
			var pending = new Stack<Activity>(new[] { activity });
			var seen = new HashSet<Activity>();
			while (pending.Count > 0)
			{
				var current = pending.Pop();
				if (!seen.Add(current))
					continue;
				if (current is StateMachine machine)
					yield return machine;
				foreach (var child in WorkflowInspectionServices.GetActivities(current))
					pending.Push(child);
			}
		}
	}

	/// <summary>Saves the tracker's current state with the instance and gives it back on load.</summary>
	public class StateTrackerPersistenceProvider : PersistenceParticipant
	{
		private readonly StateMachineStateTracker tracker;

		public StateTrackerPersistenceProvider(StateMachineStateTracker tracker)
		{
			this.tracker = tracker;
		}

		protected override void CollectValues(out IDictionary<XName, object> readWriteValues, out IDictionary<XName, object> writeOnlyValues)
		{
			readWriteValues = new Dictionary<XName, object> { { StateMachineStateTracker.CurrentStateName, tracker.CurrentState } };
			writeOnlyValues = null;
		}

		protected override void PublishValues(IDictionary<XName, object> readWriteValues)
		{
			if (readWriteValues.TryGetValue(StateMachineStateTracker.CurrentStateName, out var value))
				tracker.Restore(value as string);
		}
	}
}
