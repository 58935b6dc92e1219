// Stand-in for System.Activities (not in Mono): activities whose work is code: CodeActivity runs
// to its end at once, NativeActivity may schedule children and wait on bookmarks.
namespace System.Activities
{
	public abstract class CodeActivity : Activity
	{
		protected abstract void Execute(CodeActivityContext context);

		protected virtual void CacheMetadata(CodeActivityMetadata metadata)
		{
		}

		internal override void CollectMetadata(ActivityMetadataData data)
		{
			base.CollectMetadata(data);
			CacheMetadata(new CodeActivityMetadata(data));
		}

		internal override void InternalExecute(ActivityInstance instance, WorkflowExecutor executor)
		{
			Execute(new CodeActivityContext(instance, executor));
		}
	}

	public abstract class CodeActivity<TResult> : Activity<TResult>
	{
		protected abstract TResult Execute(CodeActivityContext context);

		protected virtual void CacheMetadata(CodeActivityMetadata metadata)
		{
		}

		internal override void CollectMetadata(ActivityMetadataData data)
		{
			base.CollectMetadata(data);
			CacheMetadata(new CodeActivityMetadata(data));
		}

		internal override void InternalExecute(ActivityInstance instance, WorkflowExecutor executor)
		{
			var context = new CodeActivityContext(instance, executor);
			Result.Set(context, Execute(context));
		}

		internal TResult Evaluate(CodeActivityContext context) => Execute(context);
	}

	public abstract class NativeActivity : Activity
	{
		protected abstract void Execute(NativeActivityContext context);

		/// <summary>By default the arguments, variables and children found on the public properties.</summary>
		protected virtual void CacheMetadata(NativeActivityMetadata metadata)
		{
		}

		/// <summary>True for an activity that waits on bookmarks, so the workflow may go idle and be persisted.</summary>
		protected virtual bool CanInduceIdle => false;

		protected virtual void Cancel(NativeActivityContext context)
		{
			context.CancelChildren();
		}

		internal override void CollectMetadata(ActivityMetadataData data)
		{
			data.CollectByReflection(this);
			CacheMetadata(new NativeActivityMetadata(data));
		}

		internal override void InternalExecute(ActivityInstance instance, WorkflowExecutor executor)
		{
			Execute(new NativeActivityContext(instance, executor));
		}
	}

	public abstract class NativeActivity<TResult> : Activity<TResult>
	{
		protected abstract void Execute(NativeActivityContext context);

		protected virtual void CacheMetadata(NativeActivityMetadata metadata)
		{
		}

		protected virtual bool CanInduceIdle => false;

		internal override void CollectMetadata(ActivityMetadataData data)
		{
			data.CollectByReflection(this);
			CacheMetadata(new NativeActivityMetadata(data));
		}

		internal override void InternalExecute(ActivityInstance instance, WorkflowExecutor executor)
		{
			Execute(new NativeActivityContext(instance, executor));
		}
	}
}
