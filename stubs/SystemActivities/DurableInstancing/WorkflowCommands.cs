// Stand-in for System.Activities.DurableInstancing (not in Mono): the persistence commands the
// workflow host sends to an instance store.
using System.Collections.Generic;
using System.Runtime.DurableInstancing;
using System.Xml.Linq;

namespace System.Activities.DurableInstancing
{
	internal static class CommandNames
	{
		public static readonly XNamespace Namespace = "urn:schemas-microsoft-com:System.Activities.Persistence/command";
	}

	/// <summary>Saves the instance's data; with CompleteInstance the instance has ended.</summary>
	public sealed class SaveWorkflowCommand : InstancePersistenceCommand
	{
		public SaveWorkflowCommand()
			: base(CommandNames.Namespace.GetName("SaveWorkflow"))
		{
		}

		public IDictionary<XName, InstanceValue> InstanceData { get; } = new Dictionary<XName, InstanceValue>();

		public bool CompleteInstance { get; set; }

		public bool UnlockInstance { get; set; }
	}

	/// <summary>Loads the instance's data; the store reports it with LoadedInstance.</summary>
	public sealed class LoadWorkflowCommand : InstancePersistenceCommand
	{
		public LoadWorkflowCommand()
			: base(CommandNames.Namespace.GetName("LoadWorkflow"))
		{
		}
	}

	public sealed class CreateWorkflowOwnerCommand : InstancePersistenceCommand
	{
		public CreateWorkflowOwnerCommand()
			: base(CommandNames.Namespace.GetName("CreateWorkflowOwner"))
		{
		}

		public IDictionary<XName, InstanceValue> InstanceOwnerMetadata { get; } = new Dictionary<XName, InstanceValue>();
	}

	public sealed class DeleteWorkflowOwnerCommand : InstancePersistenceCommand
	{
		public DeleteWorkflowOwnerCommand()
			: base(CommandNames.Namespace.GetName("DeleteWorkflowOwner"))
		{
		}
	}
}
