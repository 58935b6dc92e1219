// Stand-in for System.Activities (not in Mono): what a running activity sees: its arguments, the
// variables of its scope, the workflow instance it belongs to.
using System.Collections.Generic;
using System.Linq;

namespace System.Activities
{
	public class ActivityContext
	{
		internal ActivityContext(ActivityInstance instance, WorkflowExecutor executor)
		{
			Instance = instance;
			Executor = executor;
		}

		internal ActivityInstance Instance { get; }

		internal WorkflowExecutor Executor { get; }

		public Guid WorkflowInstanceId => Executor.InstanceId;

		/// <summary>The variables and arguments in scope, as properties.</summary>
		public WorkflowDataContext DataContext => new WorkflowDataContext(this);

		public T GetExtension<T>() where T : class => Executor.Extensions.OfType<T>().FirstOrDefault();

		public T GetValue<T>(InArgument<T> argument) => argument.Get(this);

		public T GetValue<T>(OutArgument<T> argument) => argument.Get(this);

		public T GetValue<T>(InOutArgument<T> argument) => argument.Get(this);

		public object GetValue(Argument argument) => argument.Get(this);

		public T GetValue<T>(Variable<T> variable) => variable.Get(this);

		public void SetValue<T>(InArgument<T> argument, T value) => SetArgumentValue(argument, value);

		public void SetValue<T>(OutArgument<T> argument, T value) => SetArgumentValue(argument, value);

		public void SetValue<T>(InOutArgument<T> argument, T value) => SetArgumentValue(argument, value);

		public void SetValue<T>(Variable<T> variable, T value) => SetVariableValue(variable, value);

		internal object GetArgumentValue(Argument argument)
		{
			if (argument == null)
				throw new ArgumentNullException(nameof(argument));
			for (var owner = Instance; owner != null; owner = owner.Parent)
			{
				if (owner.ArgumentValues.TryGetValue(argument, out var value))
					return value;
				if (!owner.IsExpression)
					break;
			}
			throw new InvalidOperationException($"The argument is not an argument of activity '{Instance.Activity.DisplayName}'.");
		}

		internal void SetArgumentValue(Argument argument, object value)
		{
			if (argument == null)
				throw new ArgumentNullException(nameof(argument));
			if (!Instance.ArgumentValues.ContainsKey(argument))
				throw new InvalidOperationException($"The argument is not an argument of activity '{Instance.Activity.DisplayName}'.");
			Instance.ArgumentValues[argument] = WorkflowExecutor.Coerce(value, argument.ArgumentType);
		}

		internal object GetVariableValue(Variable variable)
		{
			if (!Instance.TryFindVariable(variable, out var owner))
				throw new InvalidOperationException($"The variable '{variable.Name}' is not in scope of activity '{Instance.Activity.DisplayName}'.");
			return owner.VariableValues[variable];
		}

		internal void SetVariableValue(Variable variable, object value)
		{
			if (!Instance.TryFindVariable(variable, out var owner))
				throw new InvalidOperationException($"The variable '{variable.Name}' is not in scope of activity '{Instance.Activity.DisplayName}'.");
			owner.VariableValues[variable] = WorkflowExecutor.Coerce(value, variable.Type);
		}

		internal Location<T> GetVariableLocation<T>(Variable variable)
		{
			if (!Instance.TryFindVariable(variable, out var owner))
				throw new InvalidOperationException($"The variable '{variable.Name}' is not in scope of activity '{Instance.Activity.DisplayName}'.");
			return new Location<T>(() => owner.VariableValues[variable], v => owner.VariableValues[variable] = WorkflowExecutor.Coerce(v, variable.Type));
		}

		/// <summary>
		/// The variables and arguments an expression of this activity may name: the public
		/// variables of the enclosing scopes (nearest first) and the arguments of the enclosing
		/// composite activities, such as the workflow's own arguments.
		/// </summary>
		internal IEnumerable<KeyValuePair<string, Location>> NamesInScope()
		{
			var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
			ActivityInstance child = null;
			for (var scope = Instance; scope != null; child = scope, scope = scope.Parent)
			{
				var metadata = scope.Activity.Metadata;
				// An activity's own variables are in scope for its children, not for its arguments.
				if (child != null || !scope.IsExpression)
				{
					foreach (var variable in metadata.Variables)
					{
						if (variable.Name != null && scope.VariableValues.ContainsKey(variable) && seen.Add(variable.Name))
						{
							var owner = scope;
							var v = variable;
							yield return new KeyValuePair<string, Location>(v.Name, new BoundLocation(v.Type, () => owner.VariableValues[v], x => owner.VariableValues[v] = WorkflowExecutor.Coerce(x, v.Type)));
						}
					}
				}
				if (child != null && scope.Activity.ImplementationRoot != null && (child.Activity == scope.Activity.ImplementationRoot || child.IsExpression))
				{
					foreach (var argument in metadata.Arguments)
					{
						if (scope.ArgumentValues.ContainsKey(argument.Value) && seen.Add(argument.Key))
						{
							var owner = scope;
							var a = argument.Value;
							yield return new KeyValuePair<string, Location>(argument.Key, new BoundLocation(a.ArgumentType, () => owner.ArgumentValues[a], x => owner.ArgumentValues[a] = WorkflowExecutor.Coerce(x, a.ArgumentType)));
						}
					}
				}
			}
		}
	}

	public sealed class CodeActivityContext : ActivityContext
	{
		internal CodeActivityContext(ActivityInstance instance, WorkflowExecutor executor)
			: base(instance, executor)
		{
		}
	}

	public delegate void BookmarkCallback(NativeActivityContext context, Bookmark bookmark, object value);

	public delegate void CompletionCallback(NativeActivityContext context, ActivityInstance completedInstance);

	public delegate void CompletionCallback<TResult>(NativeActivityContext context, ActivityInstance completedInstance, TResult result);

	public sealed class NativeActivityContext : ActivityContext
	{
		internal NativeActivityContext(ActivityInstance instance, WorkflowExecutor executor)
			: base(instance, executor)
		{
		}

		public Bookmark CreateBookmark(string name, BookmarkCallback callback) => Executor.CreateBookmark(Instance, name, callback);

		public Bookmark CreateBookmark(string name) => Executor.CreateBookmark(Instance, name, null);

		public Bookmark CreateBookmark(BookmarkCallback callback) => Executor.CreateBookmark(Instance, null, callback);

		public bool RemoveBookmark(string name) => Executor.RemoveBookmark(Instance, name);

		public void RemoveAllBookmarks() => Executor.RemoveAllBookmarks(Instance);

		public ActivityInstance ScheduleActivity(Activity activity) => Executor.ScheduleActivity(Instance, activity, null);

		public ActivityInstance ScheduleActivity(Activity activity, CompletionCallback onCompleted) => Executor.ScheduleActivity(Instance, activity, onCompleted);

		public ActivityInstance ScheduleActivity<TResult>(Activity<TResult> activity, CompletionCallback<TResult> onCompleted) => Executor.ScheduleActivity(Instance, activity, onCompleted);

		/// <summary>
		/// Each call returns a fresh, changeable copy of the children, whereas System.Activities
		/// returns a read-only collection.
		/// </summary>
		public IList<ActivityInstance> GetChildren() => Instance.Children.ToList();

		public void CancelChildren()
		{
			foreach (var child in Instance.Children.ToList())
				Executor.Cancel(child);
		}
	}

	[Serializable]
	public sealed class Bookmark : IEquatable<Bookmark>
	{
		public Bookmark(string name)
		{
			Name = name;
		}

		public string Name { get; }

		/// <summary>
		/// Equality looks at the name alone, so two bookmarks made without a name, as
		/// CreateBookmark(BookmarkCallback) makes them, compare equal. In System.Activities an
		/// unnamed bookmark keeps an identity of its own, and the public constructor refuses a null
		/// or empty name.
		/// </summary>
		public bool Equals(Bookmark other) => other != null && other.Name == Name;

		public override bool Equals(object obj) => Equals(obj as Bookmark);

		public override int GetHashCode() => Name?.GetHashCode() ?? 0;

		public override string ToString() => Name;
	}

	public enum BookmarkResumptionResult
	{
		Success,
		NotFound,
		NotReady
	}
}
