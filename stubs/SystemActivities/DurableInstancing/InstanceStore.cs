// Stand-in for System.Runtime.DurableInstancing (not in Mono): where workflow instances are saved
// while they wait. A store carries out persistence commands; the workflow host sends them and
// waits for the answer.
using System.Collections.Generic;
using System.Xml.Linq;

namespace System.Runtime.DurableInstancing
{
	public abstract class InstanceStore
	{
		public InstanceOwner DefaultInstanceOwner { get; set; }

		/// <summary>Starts a command; the store calls the context's methods to report what it did.</summary>
		protected internal virtual IAsyncResult BeginTryCommand(InstancePersistenceContext context, InstancePersistenceCommand command, TimeSpan timeout, AsyncCallback callback, object state)
		{
			throw new NotSupportedException($"The instance store does not carry out '{command.Name}'.");
		}

		protected internal virtual bool EndTryCommand(IAsyncResult result)
		{
			throw new NotSupportedException();
		}

		/// <summary>Carries out a command and waits for it; false when the store does not know it.</summary>
		internal bool Execute(InstancePersistenceContext context, InstancePersistenceCommand command, TimeSpan timeout)
		{
			var result = BeginTryCommand(context, command, timeout, null, null);
			return EndTryCommand(result);
		}
	}

	public sealed class InstanceOwner
	{
		internal InstanceOwner(Guid instanceOwnerId)
		{
			InstanceOwnerId = instanceOwnerId;
		}

		public Guid InstanceOwnerId { get; }
	}

	public abstract class InstancePersistenceCommand
	{
		protected InstancePersistenceCommand(XName name)
		{
			Name = name ?? throw new ArgumentNullException(nameof(name));
		}

		public XName Name { get; }
	}

	public enum InstanceState
	{
		Unknown,
		Uninitialized,
		Initialized,
		Completed
	}

	[Flags]
	public enum InstanceValueOptions
	{
		None = 0,
		Optional = 1,
		WriteOnly = 2
	}

	public sealed class InstanceValue
	{
		public InstanceValue(object value)
			: this(value, InstanceValueOptions.None)
		{
		}

		public InstanceValue(object value, InstanceValueOptions options)
		{
			Value = value;
			Options = options;
		}

		public object Value { get; }

		public InstanceValueOptions Options { get; }
	}

	public sealed class InstanceView
	{
		internal InstanceView(Guid instanceId)
		{
			InstanceId = instanceId;
			InstanceData = new Dictionary<XName, InstanceValue>();
		}

		public Guid InstanceId { get; internal set; }

		public InstanceState InstanceState { get; internal set; }

		public IDictionary<XName, InstanceValue> InstanceData { get; internal set; }

		public InstanceOwner InstanceOwner { get; internal set; }
	}

	/// <summary>What a command is carried out for, and the store's report of what it did.</summary>
	public sealed class InstancePersistenceContext
	{
		internal InstancePersistenceContext(Guid instanceId, InstanceOwner owner)
		{
			InstanceView = new InstanceView(instanceId) { InstanceOwner = owner };
		}

		public InstanceView InstanceView { get; }

		public void BindInstanceOwner(Guid instanceOwnerId, Guid lockToken)
		{
			InstanceView.InstanceOwner = new InstanceOwner(instanceOwnerId);
		}

		public void LoadedInstance(InstanceState state, IDictionary<XName, InstanceValue> instanceData, IDictionary<XName, InstanceValue> instanceMetadata, IDictionary<Guid, IDictionary<XName, InstanceValue>> associatedInstanceKeyMetadata, IDictionary<Guid, IDictionary<XName, InstanceValue>> completedInstanceKeyMetadata)
		{
			InstanceView.InstanceState = state;
			InstanceView.InstanceData = instanceData ?? new Dictionary<XName, InstanceValue>();
		}

		public void PersistedInstance(IDictionary<XName, InstanceValue> data)
		{
			InstanceView.InstanceState = InstanceState.Initialized;
			InstanceView.InstanceData = data;
		}

		public void CompletedInstance()
		{
			InstanceView.InstanceState = InstanceState.Completed;
		}
	}

	public class InstancePersistenceException : Exception
	{
		public InstancePersistenceException(string message)
			: base(message)
		{
		}

		public InstancePersistenceException(string message, Exception innerException)
			: base(message, innerException)
		{
		}
	}
}
