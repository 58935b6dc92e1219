/*
 * Copies the required IsClient argument into the WorkflowInstance_IsClient field of the running
 * workflow instance, through the shared WorkflowCreator.CurrentInstance.
 */
using System;
using System.Activities;
using System.Activities.Presentation;
using System.Windows;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Workflows.Actions
{
	public sealed class SetIsExecutingOnClient : CodeActivity
	{
		[RequiredArgument]
		public InArgument<bool> IsClient { get; set; }

		protected override void Execute(CodeActivityContext context)
		{
			bool isClient = context.GetValue(IsClient);
			// The instance id picks which workflow instance's field gets the value.
			Guid workflowInstanceId = context.WorkflowInstanceId;

			WorkflowCreator.CurrentInstance.SetInstanceFieldValue(workflowInstanceId, "WorkflowInstance_IsClient", isClient);
		}

	}
}
