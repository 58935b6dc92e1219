// Stand-in for System.Activities (not in Mono): what an activity declares: its arguments, public
// and implementation variables and children, found by reflection over its public properties as
// the runtime does unless the activity states them itself.
using System.Collections.ObjectModel;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace System.Activities
{
	internal sealed class ActivityMetadataData
	{
		public readonly List<KeyValuePair<string, Argument>> Arguments = new List<KeyValuePair<string, Argument>>();
		public readonly List<Variable> Variables = new List<Variable>();
		public readonly List<Variable> ImplementationVariables = new List<Variable>();
		public readonly List<Activity> Children = new List<Activity>();
		public readonly List<Activity> ImplementationChildren = new List<Activity>();

		public void CollectByReflection(Activity activity)
		{
			var seen = new HashSet<string>();
			foreach (var property in activity.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance))
			{
				if (property.GetIndexParameters().Length > 0 || !property.CanRead || !seen.Add(property.Name))
					continue;
				var type = property.PropertyType;
				if (typeof(Argument).IsAssignableFrom(type))
				{
					var argument = (Argument)property.GetValue(activity);
					if (argument == null && property.CanWrite && !type.IsAbstract)
					{
						// An argument left unset is an empty one, as if it were bound to nothing.
						argument = (Argument)Activator.CreateInstance(type);
						property.SetValue(activity, argument);
					}
					if (argument != null)
						Arguments.Add(new KeyValuePair<string, Argument>(property.Name, argument));
				}
				else if (typeof(Activity).IsAssignableFrom(type))
				{
					if (property.GetValue(activity) is Activity child)
						Children.Add(child);
				}
				else if (typeof(IEnumerable<Activity>).IsAssignableFrom(type))
				{
					if (property.GetValue(activity) is IEnumerable<Activity> children)
						Children.AddRange(children.Where(c => c != null));
				}
				else if (typeof(IEnumerable<Variable>).IsAssignableFrom(type))
				{
					if (property.GetValue(activity) is IEnumerable<Variable> variables)
						Variables.AddRange(variables);
				}
			}
			// Argument expressions (other than the simple ones evaluated in place) run as children.
			foreach (var argument in Arguments)
				if (argument.Value.Expression != null)
					ImplementationChildren.Add(argument.Value.Expression);
		}

		public IEnumerable<Activity> AllChildren => Children.Concat(ImplementationChildren).Concat(Variables.Concat(ImplementationVariables).Where(v => v.Default != null).Select(v => v.Default));
	}

	public sealed class NativeActivityMetadata
	{
		private readonly ActivityMetadataData data;

		internal NativeActivityMetadata(ActivityMetadataData data)
		{
			this.data = data;
		}

		public void AddImplementationVariable(Variable variable) => data.ImplementationVariables.Add(variable);

		public void AddChild(Activity child) => data.Children.Add(child);

		public void AddVariable(Variable variable) => data.Variables.Add(variable);

		public void SetVariablesCollection(Collection<Variable> variables)
		{
			data.Variables.Clear();
			data.Variables.AddRange(variables);
		}

		public void SetChildrenCollection(Collection<Activity> children)
		{
			data.Children.Clear();
			data.Children.AddRange(children.Where(c => c != null));
		}
	}

	public sealed class CodeActivityMetadata
	{
		/// <summary>
		/// The data is ignored and this type offers no calls, so a CodeActivity's CacheMetadata
		/// override cannot declare anything through it. In System.Activities, CodeActivityMetadata
		/// is a struct with calls such as AddArgument.
		/// </summary>
		internal CodeActivityMetadata(ActivityMetadataData data)
		{
		}
	}
}
