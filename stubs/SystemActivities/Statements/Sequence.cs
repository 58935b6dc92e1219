// Stand-in for System.Activities.Statements (not in Mono): the control flow activities: children
// in order, branches, loops, assignment, parallel branches, throwing.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Markup;

namespace System.Activities.Statements
{
	[ContentProperty("Activities")]
	public sealed class Sequence : NativeActivity
	{
		private readonly Variable<int> nextIndex = new Variable<int>();

		public Collection<Activity> Activities { get; } = new Collection<Activity>();

		public Collection<Variable> Variables { get; } = new Collection<Variable>();

		protected override void CacheMetadata(NativeActivityMetadata metadata)
		{
			metadata.AddImplementationVariable(nextIndex);
		}

		protected override void Execute(NativeActivityContext context)
		{
			ScheduleNext(context);
		}

		private void ScheduleNext(NativeActivityContext context)
		{
			int index = nextIndex.Get(context);
			if (index >= Activities.Count)
				return;
			nextIndex.Set(context, index + 1);
			context.ScheduleActivity(Activities[index], OnChildCompleted);
		}

		private void OnChildCompleted(NativeActivityContext context, ActivityInstance completedInstance)
		{
			if (completedInstance.State == ActivityInstanceState.Closed)
				ScheduleNext(context);
		}
	}

	public sealed class If : NativeActivity
	{
		public If()
		{
		}

		public If(Activity<bool> condition)
		{
			Condition = new InArgument<bool>(condition);
		}

		[RequiredArgument]
		public InArgument<bool> Condition { get; set; }

		public Activity Then { get; set; }

		public Activity Else { get; set; }

		protected override void Execute(NativeActivityContext context)
		{
			var branch = Condition.Get(context) ? Then : Else;
			if (branch != null)
				context.ScheduleActivity(branch);
		}
	}

	public sealed class While : NativeActivity
	{
		public While()
		{
		}

		public While(Activity<bool> condition)
		{
			Condition = condition;
		}

		public Collection<Variable> Variables { get; } = new Collection<Variable>();

		[RequiredArgument]
		public Activity<bool> Condition { get; set; }

		public Activity Body { get; set; }

		protected override void Execute(NativeActivityContext context)
		{
			ScheduleCondition(context);
		}

		private void ScheduleCondition(NativeActivityContext context)
		{
			context.ScheduleActivity(Condition, OnConditionCompleted);
		}

		private void OnConditionCompleted(NativeActivityContext context, ActivityInstance completedInstance, bool result)
		{
			if (result && completedInstance.State == ActivityInstanceState.Closed)
			{
				if (Body != null)
					context.ScheduleActivity(Body, OnBodyCompleted);
				else
					ScheduleCondition(context);
			}
		}

		private void OnBodyCompleted(NativeActivityContext context, ActivityInstance completedInstance)
		{
			if (completedInstance.State == ActivityInstanceState.Closed)
				ScheduleCondition(context);
		}
	}

	public sealed class DoWhile : NativeActivity
	{
		public Collection<Variable> Variables { get; } = new Collection<Variable>();

		[RequiredArgument]
		public Activity<bool> Condition { get; set; }

		public Activity Body { get; set; }

		protected override void Execute(NativeActivityContext context)
		{
			ScheduleBody(context);
		}

		private void ScheduleBody(NativeActivityContext context)
		{
			if (Body != null)
				context.ScheduleActivity(Body, OnBodyCompleted);
			else
				context.ScheduleActivity(Condition, OnConditionCompleted);
		}

		private void OnBodyCompleted(NativeActivityContext context, ActivityInstance completedInstance)
		{
			if (completedInstance.State == ActivityInstanceState.Closed)
				context.ScheduleActivity(Condition, OnConditionCompleted);
		}

		private void OnConditionCompleted(NativeActivityContext context, ActivityInstance completedInstance, bool result)
		{
			if (result && completedInstance.State == ActivityInstanceState.Closed)
				ScheduleBody(context);
		}
	}

	/// <summary>Gives the value to the place named by To.</summary>
	public sealed class Assign : CodeActivity
	{
		[RequiredArgument]
		public OutArgument To { get; set; }

		[RequiredArgument]
		public InArgument Value { get; set; }

		protected override void Execute(CodeActivityContext context)
		{
			To.Set(context, Value.Get(context));
		}
	}

	public sealed class Assign<T> : CodeActivity
	{
		[RequiredArgument]
		public OutArgument<T> To { get; set; }

		[RequiredArgument]
		public InArgument<T> Value { get; set; }

		protected override void Execute(CodeActivityContext context)
		{
			To.Set(context, Value.Get(context));
		}
	}

	/// <summary>Runs all branches at once; ends when all have ended or the completion condition holds.</summary>
	[ContentProperty("Branches")]
	public sealed class Parallel : NativeActivity
	{
		public Collection<Activity> Branches { get; } = new Collection<Activity>();

		public Collection<Variable> Variables { get; } = new Collection<Variable>();

		public Activity<bool> CompletionCondition { get; set; }

		protected override void Execute(NativeActivityContext context)
		{
			for (int i = Branches.Count - 1; i >= 0; i--)
				context.ScheduleActivity(Branches[i], OnBranchCompleted);
		}

		private void OnBranchCompleted(NativeActivityContext context, ActivityInstance completedInstance)
		{
			if (CompletionCondition != null && completedInstance.State == ActivityInstanceState.Closed)
				context.ScheduleActivity(CompletionCondition, OnConditionCompleted);
		}

		private void OnConditionCompleted(NativeActivityContext context, ActivityInstance completedInstance, bool result)
		{
			if (result)
				context.CancelChildren();
		}
	}

	public sealed class Throw : CodeActivity
	{
		[RequiredArgument]
		public InArgument<Exception> Exception { get; set; }

		protected override void Execute(CodeActivityContext context)
		{
			throw Exception.Get(context);
		}
	}

	/// <summary>Runs the case whose key equals the expression's value, else the default.</summary>
	public sealed class Switch<T> : NativeActivity
	{
		public Switch()
		{
		}

		[RequiredArgument]
		public InArgument<T> Expression { get; set; }

		public IDictionary<T, Activity> Cases { get; } = new Dictionary<T, Activity>();

		public Activity Default { get; set; }

		protected override void CacheMetadata(NativeActivityMetadata metadata)
		{
			foreach (var activity in Cases.Values)
				if (activity != null)
					metadata.AddChild(activity);
		}

		protected override void Execute(NativeActivityContext context)
		{
			var value = Expression.Get(context);
			Activity branch;
			if (value == null || !Cases.TryGetValue(value, out branch))
				branch = Default;
			if (branch != null)
				context.ScheduleActivity(branch);
		}
	}

	public sealed class WriteLine : CodeActivity
	{
		public InArgument<string> Text { get; set; }

		public InArgument<System.IO.TextWriter> TextWriter { get; set; }

		protected override void Execute(CodeActivityContext context)
		{
			(TextWriter.Get(context) ?? Console.Out).WriteLine(Text.Get(context));
		}
	}

	/// <summary>Waits for the duration; the workflow is idle (and may be saved) meanwhile.</summary>
	public sealed class Delay : NativeActivity
	{
		[RequiredArgument]
		public InArgument<TimeSpan> Duration { get; set; }

		protected override bool CanInduceIdle => true;

		protected override void Execute(NativeActivityContext context)
		{
			var duration = Duration.Get(context);
			if (duration <= TimeSpan.Zero)
				return;
			var bookmark = context.CreateBookmark(OnElapsed);
			context.Executor.StartTimer(bookmark.Name, DateTime.UtcNow + duration);
		}

		private void OnElapsed(NativeActivityContext context, Bookmark bookmark, object value)
		{
		}
	}
}
