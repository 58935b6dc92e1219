// Stand-in for System.Activities (not in Mono): hosts one workflow instance: runs it on the
// calling thread until it ends or waits, tells the host through its handlers, saves it to the
// instance store when it waits (if the host asks) or ends, and loads it back.
using System.Activities.DurableInstancing;
using System.Activities.Persistence;
using System.Activities.Tracking;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.DurableInstancing;
using System.Xml.Linq;

namespace System.Activities
{
	public sealed class WorkflowApplication
	{
		internal static readonly XNamespace PropertiesNamespace = "urn:schemas-microsoft-com:System.Activities/4.0/properties";
		internal static readonly XName WorkflowStateName = PropertiesNamespace.GetName("Workflow");

		private static readonly TimeSpan StoreTimeout = TimeSpan.FromSeconds(30);
		private readonly object sync = new object();
		private readonly Activity definition;
		private readonly IDictionary<string, object> inputs;
		private WorkflowExecutor executor;
		private bool loaded;
		private bool unloaded;

		public WorkflowApplication(Activity workflowDefinition)
			: this(workflowDefinition, (IDictionary<string, object>)null)
		{
		}

		public WorkflowApplication(Activity workflowDefinition, IDictionary<string, object> inputs)
		{
			definition = workflowDefinition ?? throw new ArgumentNullException(nameof(workflowDefinition));
			this.inputs = inputs;
			Id = Guid.NewGuid();
			Extensions = new WorkflowInstanceExtensionManager();
		}

		public WorkflowApplication(Activity workflowDefinition, WorkflowIdentity definitionIdentity)
			: this(workflowDefinition)
		{
			DefinitionIdentity = definitionIdentity;
		}

		public Guid Id { get; private set; }

		internal Activity Definition => definition;

		public WorkflowIdentity DefinitionIdentity { get; }

		public InstanceStore InstanceStore { get; set; }

		public WorkflowInstanceExtensionManager Extensions { get; }

		public Func<WorkflowApplicationIdleEventArgs, PersistableIdleAction> PersistableIdle { get; set; }

		public Action<WorkflowApplicationIdleEventArgs> Idle { get; set; }

		public Action<WorkflowApplicationEventArgs> Unloaded { get; set; }

		public Func<WorkflowApplicationUnhandledExceptionEventArgs, UnhandledExceptionAction> OnUnhandledException { get; set; }

		public Action<WorkflowApplicationCompletedEventArgs> Completed { get; set; }

		public Action<WorkflowApplicationAbortedEventArgs> Aborted { get; set; }

		/// <summary>Registers an instance owner for the store, as the host does before saving instances to it.</summary>
		public static void CreateDefaultInstanceOwner(InstanceStore instanceStore, WorkflowIdentity definitionIdentity, WorkflowIdentityFilter identityFilter)
		{
			// The definitionIdentity and identityFilter arguments are not used, so the owner
			// carries none of the identity data that System.Activities would register with it.
			var context = new InstancePersistenceContext(Guid.Empty, null);
			instanceStore.Execute(context, new CreateWorkflowOwnerCommand(), StoreTimeout);
			instanceStore.DefaultInstanceOwner = context.InstanceView.InstanceOwner ?? new InstanceOwner(Guid.NewGuid());
		}

		/// <summary>Reads a saved instance from the store, to be given to Load.</summary>
		public static WorkflowApplicationInstance GetInstance(Guid instanceId, InstanceStore instanceStore)
		{
			if (instanceStore == null)
				throw new ArgumentNullException(nameof(instanceStore));
			var context = new InstancePersistenceContext(instanceId, instanceStore.DefaultInstanceOwner);
			if (!instanceStore.Execute(context, new LoadWorkflowCommand(), StoreTimeout) || context.InstanceView.InstanceState != InstanceState.Initialized)
				throw new InstancePersistenceException($"The instance store holds no workflow instance '{instanceId}'.");
			return new WorkflowApplicationInstance(instanceId, instanceStore, context.InstanceView.InstanceData);
		}

		/// <summary>
		/// The work runs on the calling thread, so Completed, Idle and the other handlers have
		/// already fired when this call returns. System.Activities schedules the work and returns
		/// at once.
		/// </summary>
		public void Run()
		{
			lock (sync)
			{
				EnsureNotUnloaded();
				if (executor == null)
				{
					executor = NewExecutor();
					executor.Start(inputs);
				}
				Continue();
			}
		}

		public void Load(WorkflowApplicationInstance instance)
		{
			lock (sync)
			{
				if (executor != null)
					throw new InvalidOperationException("The workflow application already holds an instance.");
				Id = instance.InstanceId;
				InstanceStore = InstanceStore ?? instance.InstanceStore;
				executor = NewExecutor();
				if (!instance.Data.TryGetValue(WorkflowStateName, out var state) || !(state.Value is XElement element))
					throw new InstancePersistenceException($"The saved instance '{instance.InstanceId}' holds no workflow state.");
				executor.Load(element);
				var values = instance.Data.Where(d => d.Key != WorkflowStateName).ToDictionary(d => d.Key, d => d.Value.Value);
				foreach (var participant in executor.Extensions.OfType<PersistenceParticipant>())
					participant.Publish(values);
				loaded = true;
			}
		}

		public BookmarkResumptionResult ResumeBookmark(string bookmarkName, object value)
		{
			lock (sync)
			{
				EnsureNotUnloaded();
				if (executor == null || executor.CompletionState != null)
					return BookmarkResumptionResult.NotReady;
				if (executor.RootInstance == null)
				{
					executor.Start(inputs);
					executor.RunUntilIdle();
				}
				var result = executor.ResumeBookmark(bookmarkName, value);
				if (result == BookmarkResumptionResult.Success)
				{
					executor.Track(new WorkflowInstanceRecord(Id, definition.DisplayName, WorkflowInstanceStates.Resumed));
					Continue();
				}
				return result;
			}
		}

		public BookmarkResumptionResult ResumeBookmark(Bookmark bookmark, object value) => ResumeBookmark(bookmark.Name, value);

		/// <summary>Saves the instance to the store (if one is set) and removes it from memory.</summary>
		public void Unload()
		{
			lock (sync)
			{
				if (unloaded)
					return;
				if (executor != null && executor.CompletionState == null && InstanceStore != null)
					Persist(false);
				UnloadCore();
			}
		}

		public void Terminate(Exception reason)
		{
			lock (sync)
			{
				EnsureNotUnloaded();
				if (executor == null)
					executor = NewExecutor();
				executor.Terminate(reason, ActivityInstanceState.Faulted);
				Finish();
			}
		}

		public void Terminate(string reason) => Terminate(new WorkflowApplicationTerminatedException(reason, Id));

		public void Cancel()
		{
			lock (sync)
			{
				EnsureNotUnloaded();
				if (executor?.RootInstance == null)
					return;
				executor.Cancel(executor.RootInstance);
				Continue();
			}
		}

		public void Abort(string reason = null)
		{
			lock (sync)
			{
				AbortCore(new WorkflowApplicationAbortedException(reason ?? "The workflow was aborted.", Id));
			}
		}

		private WorkflowExecutor NewExecutor()
		{
			var created = new WorkflowExecutor(definition, Id, Extensions.Resolve());
			created.TimerExpired += name => ResumeBookmark(name, null);
			return created;
		}

		private void EnsureNotUnloaded()
		{
			if (unloaded)
				throw new WorkflowApplicationUnloadedException("The workflow instance has been unloaded.", Id);
		}

		/// <summary>Runs the queued work, then tells the host how the instance stands.</summary>
		private void Continue()
		{
			executor.RunUntilIdle();
			if (executor.UnhandledException != null)
			{
				var exception = executor.UnhandledException;
				executor.UnhandledException = null;
				var action = OnUnhandledException?.Invoke(new WorkflowApplicationUnhandledExceptionEventArgs(Id, exception)) ?? UnhandledExceptionAction.Terminate;
				switch (action)
				{
					case UnhandledExceptionAction.Abort:
						AbortCore(exception);
						return;
					case UnhandledExceptionAction.Cancel:
						executor.Cancel(executor.RootInstance);
						Continue();
						return;
					default:
						executor.Terminate(exception, ActivityInstanceState.Faulted);
						break;
				}
			}
			if (executor.CompletionState != null)
			{
				Finish();
				return;
			}
			if (!executor.HasBookmarks)
				return;

			executor.Track(new WorkflowInstanceRecord(Id, definition.DisplayName, WorkflowInstanceStates.Idle));
			var args = new WorkflowApplicationIdleEventArgs(Id, executor.BookmarkNames.Select(n => new BookmarkInfo(n)).ToList());
			Idle?.Invoke(args);
			if (InstanceStore != null && PersistableIdle != null)
			{
				var action = PersistableIdle(args);
				if (action == PersistableIdleAction.Persist)
					TryPersist(false);
				else if (action == PersistableIdleAction.Unload && TryPersist(false))
					UnloadCore();
			}
		}

		private void Finish()
		{
			executor.StopAllTimers();
			var state = executor.CompletionState ?? ActivityInstanceState.Faulted;
			Completed?.Invoke(new WorkflowApplicationCompletedEventArgs(Id, state, executor.TerminationException, executor.Outputs ?? new Dictionary<string, object>()));
			if (InstanceStore != null && !TryPersist(true))
				return;
			UnloadCore();
		}

		private bool TryPersist(bool complete)
		{
			try
			{
				Persist(complete);
				return true;
			}
			catch (Exception e)
			{
				AbortCore(e);
				return false;
			}
		}

		private void Persist(bool complete)
		{
			var command = new SaveWorkflowCommand { CompleteInstance = complete, UnlockInstance = true };
			if (!complete)
				command.InstanceData[WorkflowStateName] = new InstanceValue(executor.Save());
			foreach (var participant in executor.Extensions.OfType<PersistenceParticipant>())
			{
				participant.Collect(out var readWrite, out var writeOnly);
				foreach (var value in (readWrite ?? new Dictionary<XName, object>()).Concat(writeOnly ?? new Dictionary<XName, object>()))
					command.InstanceData[value.Key] = new InstanceValue(value.Value);
			}
			var context = new InstancePersistenceContext(Id, InstanceStore.DefaultInstanceOwner);
			if (!InstanceStore.Execute(context, command, StoreTimeout))
				throw new InstancePersistenceException($"The instance store did not save workflow instance '{Id}'.");
			executor.Track(new WorkflowInstanceRecord(Id, definition.DisplayName, WorkflowInstanceStates.Persisted));
		}

		private void UnloadCore()
		{
			if (unloaded)
				return;
			unloaded = true;
			executor?.StopAllTimers();
			executor?.Track(new WorkflowInstanceRecord(Id, definition.DisplayName, WorkflowInstanceStates.Unloaded));
			Unloaded?.Invoke(new WorkflowApplicationEventArgs(Id));
		}

		private void AbortCore(Exception reason)
		{
			if (unloaded)
				return;
			unloaded = true;
			executor?.StopAllTimers();
			executor?.Track(new WorkflowInstanceRecord(Id, definition.DisplayName, WorkflowInstanceStates.Aborted));
			Aborted?.Invoke(new WorkflowApplicationAbortedEventArgs(Id, reason));
		}
	}

	public sealed class WorkflowApplicationInstance
	{
		internal WorkflowApplicationInstance(Guid instanceId, InstanceStore store, IDictionary<XName, InstanceValue> data)
		{
			InstanceId = instanceId;
			InstanceStore = store;
			Data = data;
		}

		public Guid InstanceId { get; }

		/// <summary>
		/// This is always null here. In System.Activities it gives the definition identity saved
		/// with the instance.
		/// </summary>
		public WorkflowIdentity DefinitionIdentity => null;

		public InstanceStore InstanceStore { get; }

		internal IDictionary<XName, InstanceValue> Data { get; }
	}

	/// <summary>The host's extensions: objects, or factories called once per instance.</summary>
	public sealed class WorkflowInstanceExtensionManager
	{
		private readonly List<object> extensions = new List<object>();
		private readonly List<Func<object>> factories = new List<Func<object>>();

		public void Add(object singletonExtension)
		{
			extensions.Add(singletonExtension ?? throw new ArgumentNullException(nameof(singletonExtension)));
		}

		/// <summary>
		/// A null factory is not checked here and fails only when Resolve calls it.
		/// System.Activities throws ArgumentNullException at once.
		/// </summary>
		public void Add<T>(Func<T> extensionCreationFunction) where T : class
		{
			factories.Add(() => extensionCreationFunction());
		}

		/// <summary>The extensions of one instance: the objects, then one made by each factory.</summary>
		internal IList<object> Resolve() => extensions.Concat(factories.Select(f => f())).ToList();
	}

	public sealed class WorkflowIdentity
	{
		public WorkflowIdentity()
		{
		}

		public WorkflowIdentity(string name, Version version, string package)
		{
			Name = name;
			Version = version;
			Package = package;
		}

		public string Name { get; set; }

		public Version Version { get; set; }

		public string Package { get; set; }

		public override string ToString() => Name + (Version != null ? "; Version=" + Version : "");
	}

	public enum WorkflowIdentityFilter
	{
		Exact,
		Any,
		AnyRevision
	}

	public enum PersistableIdleAction
	{
		None,
		Unload,
		Persist
	}

	public enum UnhandledExceptionAction
	{
		Abort,
		Cancel,
		Terminate
	}

	public sealed class BookmarkInfo
	{
		internal BookmarkInfo(string bookmarkName)
		{
			BookmarkName = bookmarkName;
		}

		public string BookmarkName { get; }
	}

	public class WorkflowApplicationEventArgs : EventArgs
	{
		internal WorkflowApplicationEventArgs(Guid instanceId)
		{
			InstanceId = instanceId;
		}

		public Guid InstanceId { get; }
	}

	public sealed class WorkflowApplicationIdleEventArgs : WorkflowApplicationEventArgs
	{
		internal WorkflowApplicationIdleEventArgs(Guid instanceId, IList<BookmarkInfo> bookmarks)
			: base(instanceId)
		{
			Bookmarks = new System.Collections.ObjectModel.ReadOnlyCollection<BookmarkInfo>(bookmarks);
		}

		public System.Collections.ObjectModel.ReadOnlyCollection<BookmarkInfo> Bookmarks { get; }
	}

	public sealed class WorkflowApplicationCompletedEventArgs : WorkflowApplicationEventArgs
	{
		internal WorkflowApplicationCompletedEventArgs(Guid instanceId, ActivityInstanceState completionState, Exception terminationException, IDictionary<string, object> outputs)
			: base(instanceId)
		{
			CompletionState = completionState;
			TerminationException = terminationException;
			Outputs = outputs;
		}

		public ActivityInstanceState CompletionState { get; }

		public Exception TerminationException { get; }

		public IDictionary<string, object> Outputs { get; }
	}

	public sealed class WorkflowApplicationUnhandledExceptionEventArgs : WorkflowApplicationEventArgs
	{
		internal WorkflowApplicationUnhandledExceptionEventArgs(Guid instanceId, Exception exception)
			: base(instanceId)
		{
			UnhandledException = exception;
		}

		public Exception UnhandledException { get; }
	}

	public sealed class WorkflowApplicationAbortedEventArgs : WorkflowApplicationEventArgs
	{
		internal WorkflowApplicationAbortedEventArgs(Guid instanceId, Exception reason)
			: base(instanceId)
		{
			Reason = reason;
		}

		public Exception Reason { get; }
	}

	public class WorkflowApplicationException : Exception
	{
		public WorkflowApplicationException(string message, Guid instanceId)
			: base(message)
		{
			InstanceId = instanceId;
		}

		public Guid InstanceId { get; }
	}

	public sealed class WorkflowApplicationUnloadedException : WorkflowApplicationException
	{
		public WorkflowApplicationUnloadedException(string message, Guid instanceId) : base(message, instanceId) { }
	}

	public sealed class WorkflowApplicationTerminatedException : WorkflowApplicationException
	{
		public WorkflowApplicationTerminatedException(string message, Guid instanceId) : base(message, instanceId) { }
	}

	public sealed class WorkflowApplicationAbortedException : WorkflowApplicationException
	{
		public WorkflowApplicationAbortedException(string message, Guid instanceId) : base(message, instanceId) { }
	}
}
