// Stand-in for System.Activities (not in Mono): the variables and arguments in an activity's
// scope, offered as properties that can be read and written.
using System.ComponentModel;
using System.Linq;

namespace System.Activities
{
	public sealed class WorkflowDataContext : CustomTypeDescriptor
	{
		private readonly ActivityContext context;

		internal WorkflowDataContext(ActivityContext context)
		{
			this.context = context;
		}

		public override PropertyDescriptorCollection GetProperties() => GetProperties(null);

		public override PropertyDescriptorCollection GetProperties(Attribute[] attributes)
		{
			var names = context.NamesInScope().ToList();
			names.Reverse(); // outermost first, as the scopes are declared
			return new PropertyDescriptorCollection(names.Select(n => (PropertyDescriptor)new LocationPropertyDescriptor(n.Key, n.Value)).ToArray(), true);
		}

		private sealed class LocationPropertyDescriptor : PropertyDescriptor
		{
			private readonly Location location;
			private readonly Type type;

			public LocationPropertyDescriptor(string name, Location location)
				: base(name, null)
			{
				this.location = location;
				type = location.LocationType;
			}

			public override Type ComponentType => typeof(WorkflowDataContext);
			public override bool IsReadOnly => false;
			public override Type PropertyType => type;
			public override bool CanResetValue(object component) => false;
			public override object GetValue(object component) => location.Value;
			public override void ResetValue(object component) { }
			public override void SetValue(object component, object value) => location.Value = value;
			public override bool ShouldSerializeValue(object component) => false;
		}
	}
}
