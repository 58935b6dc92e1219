// Stand-in for System.Activities (not in Mono): the base of every activity. An activity is a
// definition; each run of it is an ActivityInstance that the WorkflowExecutor schedules.
using System.Collections.Generic;

namespace System.Activities
{
	public abstract class Activity
	{
		private ActivityMetadataData metadata;

		protected Activity()
		{
			string name = GetType().Name;
			int tick = name.IndexOf('`');
			DisplayName = tick < 0 ? name : name.Substring(0, tick);
		}

		public string DisplayName { get; set; }

		/// <summary>The activity's place in its workflow ("1", "1.2"...), set when the workflow is prepared.</summary>
		public string Id { get; internal set; }

		/// <summary>A composite activity's body, built once per workflow.</summary>
		protected virtual Func<Activity> Implementation { get; set; }

		internal Activity ImplementationRoot { get; private set; }

		internal ActivityMetadataData Metadata
		{
			get
			{
				if (metadata == null)
				{
					metadata = new ActivityMetadataData();
					CollectMetadata(metadata);
					if (Implementation != null)
					{
						ImplementationRoot = Implementation();
						if (ImplementationRoot != null)
							metadata.ImplementationChildren.Add(ImplementationRoot);
					}
				}
				return metadata;
			}
		}

		internal virtual void CollectMetadata(ActivityMetadataData data)
		{
			data.CollectByReflection(this);
		}

		/// <summary>Starts one run of the activity; a composite runs its body.</summary>
		internal virtual void InternalExecute(ActivityInstance instance, WorkflowExecutor executor)
		{
			if (ImplementationRoot != null)
				executor.ScheduleActivity(instance, ImplementationRoot, null);
		}

		/// <summary>A run may end when it has no running children and holds no bookmark.</summary>
		internal virtual bool CanComplete(ActivityInstance instance) => true;

		public override string ToString() => Id + ": " + DisplayName;
	}

	public abstract class Activity<TResult> : ActivityWithResult
	{
		protected Activity()
		{
			Result = new OutArgument<TResult>();
		}

		public new OutArgument<TResult> Result
		{
			get => (OutArgument<TResult>)base.Result;
			set => base.Result = value;
		}

		public override Type ResultType => typeof(TResult);

		public static implicit operator Activity<TResult>(TResult constValue) => new Literal<TResult>(constValue);
	}

	public abstract class ActivityWithResult : Activity
	{
		public OutArgument Result { get; set; }

		public abstract Type ResultType { get; }
	}
}
