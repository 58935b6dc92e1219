// Stand-in for System.Activities (not in Mono): a workflow defined at run time (as loaded from
// XAML): its arguments are its properties, its body the implementation.
using System.Collections.ObjectModel;
using System.Linq;

namespace System.Activities
{
	public sealed class DynamicActivity : Activity
	{
		public DynamicActivity()
		{
			Properties = new PropertyCollection();
		}

		public string Name { get; set; }

		public KeyedCollection<string, DynamicActivityProperty> Properties { get; }

		public new Func<Activity> Implementation
		{
			get => base.Implementation;
			set => base.Implementation = value;
		}

		internal override void CollectMetadata(ActivityMetadataData data)
		{
			foreach (var property in Properties)
			{
				if (property.Value == null && typeof(Argument).IsAssignableFrom(property.Type))
					property.Value = Activator.CreateInstance(property.Type);
				if (property.Value is Argument argument)
				{
					data.Arguments.Add(new System.Collections.Generic.KeyValuePair<string, Argument>(property.Name, argument));
					if (argument.Expression != null)
						data.ImplementationChildren.Add(argument.Expression);
				}
			}
		}

		private sealed class PropertyCollection : KeyedCollection<string, DynamicActivityProperty>
		{
			protected override string GetKeyForItem(DynamicActivityProperty item) => item.Name;
		}
	}

	public sealed class DynamicActivityProperty
	{
		public string Name { get; set; }

		/// <summary>For an argument, its type: InArgument&lt;T&gt;, OutArgument&lt;T&gt;...</summary>
		public Type Type { get; set; }

		/// <summary>For an argument, the argument itself, with its default expression.</summary>
		public object Value { get; set; }

		public Collection<Attribute> Attributes { get; } = new Collection<Attribute>();

		public override string ToString() => Name;
	}

	/// <summary>A workflow definition being written (in the designer) before it becomes an activity.</summary>
	public sealed class ActivityBuilder
	{
		public string Name { get; set; }

		public Activity Implementation { get; set; }

		public Collection<DynamicActivityProperty> Properties { get; } = new Collection<DynamicActivityProperty>();
	}
}
