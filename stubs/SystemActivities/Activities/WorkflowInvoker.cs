// Stand-in for System.Activities (not in Mono): runs a workflow to its end on the calling thread
// and returns its result or outputs. A workflow that waits on a bookmark can't end here.
using System.Collections.Generic;

namespace System.Activities
{
	public sealed class WorkflowInvoker
	{
		private readonly Activity workflow;

		public WorkflowInvoker(Activity workflow)
		{
			this.workflow = workflow ?? throw new ArgumentNullException(nameof(workflow));
		}

		public static IDictionary<string, object> Invoke(Activity workflow) => Run(workflow, null);

		public static IDictionary<string, object> Invoke(Activity workflow, IDictionary<string, object> inputs) => Run(workflow, inputs);

		public static TResult Invoke<TResult>(Activity<TResult> workflow)
		{
			var outputs = Run(workflow, null);
			return (TResult)outputs["Result"];
		}

		public IDictionary<string, object> Invoke(IDictionary<string, object> inputs) => Run(workflow, inputs);

		private static IDictionary<string, object> Run(Activity workflow, IDictionary<string, object> inputs)
		{
			var executor = new WorkflowExecutor(workflow, Guid.NewGuid(), new List<object>());
			executor.Start(inputs);
			executor.RunUntilIdle();
			if (executor.UnhandledException != null)
				throw executor.UnhandledException;
			if (executor.CompletionState == null)
				throw new InvalidOperationException("The workflow waits on a bookmark; it can't be run to its end by WorkflowInvoker.");
			if (executor.CompletionState != ActivityInstanceState.Closed)
				throw executor.TerminationException ?? new OperationCanceledException("The workflow was canceled.");
			return executor.Outputs;
		}
	}
}
