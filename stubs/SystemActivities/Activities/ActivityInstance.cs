// Stand-in for System.Activities (not in Mono): one run of an activity, with the values of its
// arguments and variables.
using System.Collections.Generic;

namespace System.Activities
{
	public enum ActivityInstanceState
	{
		Executing,
		Closed,
		Canceled,
		Faulted
	}

	public sealed class ActivityInstance
	{
		internal readonly Dictionary<Argument, object> ArgumentValues = new Dictionary<Argument, object>();
		internal readonly Dictionary<Variable, object> VariableValues = new Dictionary<Variable, object>();
		internal readonly List<ActivityInstance> Children = new List<ActivityInstance>();

		internal ActivityInstance(string id, Activity activity, ActivityInstance parent)
		{
			Id = id;
			Activity = activity;
			Parent = parent;
		}

		public string Id { get; }

		public Activity Activity { get; }

		public ActivityInstanceState State { get; internal set; }

		public bool IsCompleted => State != ActivityInstanceState.Executing;

		internal ActivityInstance Parent { get; }

		/// <summary>Called in the parent's context when this run ends.</summary>
		internal Delegate CompletionCallback { get; set; }

		internal int BookmarkCount { get; set; }

		/// <summary>Set for an expression run in place, whose names are looked up from its owner's scope.</summary>
		internal bool IsExpression { get; set; }

		internal bool TryFindVariable(Variable variable, out ActivityInstance owner)
		{
			for (owner = this; owner != null; owner = owner.Parent)
				if (owner.VariableValues.ContainsKey(variable))
					return true;
			return false;
		}
	}
}
