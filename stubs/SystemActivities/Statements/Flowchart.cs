// Stand-in for System.Activities.Statements (not in Mono): a flowchart: from the start node, each
// step runs its action and goes on to its next node, each decision to its true or false node.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Markup;

namespace System.Activities.Statements
{
	[ContentProperty("Nodes")]
	public sealed class Flowchart : NativeActivity
	{
		private readonly Variable<int> current = new Variable<int>();

		public Collection<Variable> Variables { get; } = new Collection<Variable>();

		public FlowNode StartNode { get; set; }

		public Collection<FlowNode> Nodes { get; } = new Collection<FlowNode>();

		/// <summary>The listed nodes and every node reachable from the start.</summary>
		internal List<FlowNode> AllNodes
		{
			get
			{
				var all = new List<FlowNode>();
				var pending = new Queue<FlowNode>(new[] { StartNode }.Concat(Nodes));
				while (pending.Count > 0)
				{
					var node = pending.Dequeue();
					if (node == null || all.Contains(node))
						continue;
					all.Add(node);
					foreach (var next in node.NextNodes)
						pending.Enqueue(next);
				}
				return all;
			}
		}

		protected override void CacheMetadata(NativeActivityMetadata metadata)
		{
			metadata.AddImplementationVariable(current);
			foreach (var node in AllNodes)
				foreach (var activity in node.Activities)
					metadata.AddChild(activity);
		}

		protected override void Execute(NativeActivityContext context)
		{
			Go(context, StartNode);
		}

		private void Go(NativeActivityContext context, FlowNode node)
		{
			while (node != null)
			{
				current.Set(context, AllNodes.IndexOf(node));
				if (node is FlowStep step)
				{
					if (step.Action != null)
					{
						context.ScheduleActivity(step.Action, OnStepCompleted);
						return;
					}
					node = step.Next;
				}
				else if (node is FlowDecision decision)
				{
					node = (bool)context.Executor.Evaluate(decision.Condition, context.Instance, false) ? decision.True : decision.False;
				}
				else
				{
					throw new NotSupportedException($"Flowchart node '{node.GetType().Name}' is not supported.");
				}
			}
		}

		private void OnStepCompleted(NativeActivityContext context, ActivityInstance completedInstance)
		{
			if (completedInstance.State == ActivityInstanceState.Closed)
				Go(context, ((FlowStep)AllNodes[current.Get(context)]).Next);
		}
	}

	public abstract class FlowNode
	{
		internal abstract IEnumerable<FlowNode> NextNodes { get; }

		internal abstract IEnumerable<Activity> Activities { get; }
	}

	public sealed class FlowStep : FlowNode
	{
		public Activity Action { get; set; }

		public FlowNode Next { get; set; }

		internal override IEnumerable<FlowNode> NextNodes => new[] { Next };

		internal override IEnumerable<Activity> Activities => Action != null ? new[] { Action } : new Activity[0];
	}

	public sealed class FlowDecision : FlowNode
	{
		public Activity<bool> Condition { get; set; }

		public FlowNode True { get; set; }

		public FlowNode False { get; set; }

		public string DisplayName { get; set; } = "Decision";

		internal override IEnumerable<FlowNode> NextNodes => new[] { True, False };

		internal override IEnumerable<Activity> Activities => Condition != null ? new Activity[] { Condition } : new Activity[0];
	}
}
