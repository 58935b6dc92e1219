// Stand-in for System.Activities.Statements (not in Mono): a state machine: each state runs its
// Entry, then waits on the triggers of its transitions; when a trigger ends, the first of its
// transitions whose condition holds is taken (Exit, Action, then the target state). A final
// state ends the machine.
using System.Activities.Statements.Tracking;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Markup;

namespace System.Activities.Statements
{
	[ContentProperty("States")]
	public sealed class StateMachine : NativeActivity
	{
		private readonly Variable<int> currentState = new Variable<int>();
		private readonly Variable<int> takenTransition = new Variable<int>();

		public Collection<State> States { get; } = new Collection<State>();

		public Collection<Variable> Variables { get; } = new Collection<Variable>();

		public State InitialState { get; set; }

		protected override void CacheMetadata(NativeActivityMetadata metadata)
		{
			metadata.AddImplementationVariable(currentState);
			metadata.AddImplementationVariable(takenTransition);
			foreach (var state in AllStates)
			{
				foreach (var variable in state.Variables)
					metadata.AddVariable(variable);
				foreach (var activity in new[] { state.Entry, state.Exit }.Concat(state.Transitions.SelectMany(t => new[] { t.Trigger, t.Action, t.Condition })))
					if (activity != null)
						metadata.AddChild(activity);
			}
		}

		/// <summary>The listed states and every state a transition leads to.</summary>
		internal List<State> AllStates
		{
			get
			{
				var all = new List<State>();
				var pending = new Queue<State>(States.Concat(InitialState != null ? new[] { InitialState } : new State[0]));
				while (pending.Count > 0)
				{
					var state = pending.Dequeue();
					if (state == null || all.Contains(state))
						continue;
					all.Add(state);
					foreach (var transition in state.Transitions)
						pending.Enqueue(transition.To);
				}
				return all;
			}
		}

		protected override bool CanInduceIdle => true;

		protected override void Execute(NativeActivityContext context)
		{
			// A missing initial state fails here only when the machine runs. The real StateMachine
			// reports it as a validation error before the workflow starts.
			if (InitialState == null)
				throw new InvalidOperationException($"State machine '{DisplayName}' has no initial state.");
			Enter(context, InitialState);
		}

		private void Enter(NativeActivityContext context, State state)
		{
			currentState.Set(context, AllStates.IndexOf(state));
			context.Executor.Track(new StateMachineStateRecord(context.WorkflowInstanceId, DisplayName, state));
			if (state.Entry != null)
				context.ScheduleActivity(state.Entry, OnEntryCompleted);
			else
				AfterEntry(context);
		}

		private State Current(ActivityContext context) => AllStates[currentState.Get(context)];

		private void OnEntryCompleted(NativeActivityContext context, ActivityInstance completedInstance)
		{
			if (completedInstance.State == ActivityInstanceState.Closed)
				AfterEntry(context);
		}

		private void AfterEntry(NativeActivityContext context)
		{
			var state = Current(context);
			if (state.IsFinal)
				return;
			foreach (var trigger in state.Transitions.Select(t => t.Trigger).Distinct())
			{
				if (trigger != null)
					context.ScheduleActivity(trigger, OnTriggerCompleted);
				else
					TryTransitions(context, null);
			}
		}

		private void OnTriggerCompleted(NativeActivityContext context, ActivityInstance completedInstance)
		{
			if (completedInstance.State != ActivityInstanceState.Closed)
				return;
			TryTransitions(context, completedInstance.Activity);
		}

		private void TryTransitions(NativeActivityContext context, Activity trigger)
		{
			var state = Current(context);
			foreach (var transition in state.Transitions.Where(t => t.Trigger == trigger))
			{
				if (transition.Condition == null || (bool)context.Executor.Evaluate(transition.Condition, context.Instance, false))
				{
					// The other triggers of the state stop waiting.
					context.CancelChildren();
					takenTransition.Set(context, state.Transitions.IndexOf(transition));
					if (state.Exit != null)
						context.ScheduleActivity(state.Exit, OnExitCompleted);
					else
						AfterExit(context);
					return;
				}
			}
			// No condition holds: the trigger waits again.
			if (trigger != null)
				context.ScheduleActivity(trigger, OnTriggerCompleted);
		}

		private void OnExitCompleted(NativeActivityContext context, ActivityInstance completedInstance)
		{
			if (completedInstance.State == ActivityInstanceState.Closed)
				AfterExit(context);
		}

		private void AfterExit(NativeActivityContext context)
		{
			var transition = Current(context).Transitions[takenTransition.Get(context)];
			if (transition.Action != null)
				context.ScheduleActivity(transition.Action, OnActionCompleted);
			else
				Enter(context, transition.To);
		}

		private void OnActionCompleted(NativeActivityContext context, ActivityInstance completedInstance)
		{
			if (completedInstance.State == ActivityInstanceState.Closed)
				Enter(context, Current(context).Transitions[takenTransition.Get(context)].To);
		}
	}

	public sealed class State
	{
		public string DisplayName { get; set; } = "State";

		public Activity Entry { get; set; }

		public Activity Exit { get; set; }

		public bool IsFinal { get; set; }

		public Collection<Transition> Transitions { get; } = new Collection<Transition>();

		public Collection<Variable> Variables { get; } = new Collection<Variable>();

		public override string ToString() => DisplayName;
	}

	public sealed class Transition
	{
		public string DisplayName { get; set; } = "Transition";

		public Activity Trigger { get; set; }

		public Activity<bool> Condition { get; set; }

		public Activity Action { get; set; }

		public State To { get; set; }

		public override string ToString() => DisplayName;
	}
}

namespace System.Activities.Statements.Tracking
{
	/// <summary>Tracked when a state machine enters a state.</summary>
	public sealed class StateMachineStateRecord : System.Activities.Tracking.TrackingRecord
	{
		/// <summary>
		/// This record derives straight from TrackingRecord, while the real StateMachineStateRecord
		/// is a CustomTrackingRecord.
		/// </summary>
		internal StateMachineStateRecord(Guid instanceId, string stateMachineName, State state)
			: base(instanceId)
		{
			StateMachineName = stateMachineName;
			StateName = state.DisplayName;
			State = state;
		}

		public string StateMachineName { get; }

		public string StateName { get; }

		internal State State { get; }
	}
}
