// Stand-in for System.Activities (not in Mono): a named storage place of an activity's scope. Its
// value lives in the ActivityInstance of the activity that declares it.
namespace System.Activities
{
	public abstract class Variable
	{
		internal Variable()
		{
		}

		public string Name { get; set; }

		public abstract Type Type { get; }

		/// <summary>Expression that gives the starting value; none gives the type's default.</summary>
		public ActivityWithResult Default { get; protected set; }

		public object Get(ActivityContext context) => context.GetVariableValue(this);

		public void Set(ActivityContext context, object value) => context.SetVariableValue(this, value);

		internal object DefaultValue => Type.IsValueType ? Activator.CreateInstance(Type) : null;

		public static Variable Create(string name, Type type, VariableModifiers modifiers)
		{
			var variable = (Variable)Activator.CreateInstance(typeof(Variable<>).MakeGenericType(type));
			variable.Name = name;
			return variable;
		}

		public override string ToString() => Name;
	}

	[Flags]
	public enum VariableModifiers
	{
		None = 0,
		ReadOnly = 1,
		Mapped = 2
	}

	public sealed class Variable<T> : Variable
	{
		public Variable()
		{
		}

		public Variable(string name)
		{
			Name = name;
		}

		public new Activity<T> Default
		{
			get => (Activity<T>)base.Default;
			set => base.Default = value;
		}

		public override Type Type => typeof(T);

		public new T Get(ActivityContext context) => (T)context.GetVariableValue(this);

		public void Set(ActivityContext context, T value) => context.SetVariableValue(this, value);
	}

	/// <summary>A place a value can be read from and written to.</summary>
	public abstract class Location
	{
		public abstract Type LocationType { get; }

		public object Value
		{
			get => ValueCore;
			set => ValueCore = value;
		}

		protected abstract object ValueCore { get; set; }
	}

	public class Location<T> : Location
	{
		private readonly Func<object> getter;
		private readonly Action<object> setter;

		public Location()
		{
			object value = default(T);
			getter = () => value;
			setter = v => value = v;
		}

		internal Location(Func<object> get, Action<object> set)
		{
			getter = get;
			setter = set;
		}

		public override Type LocationType => typeof(T);

		public new T Value
		{
			get => (T)getter();
			set => setter(value);
		}

		protected override object ValueCore
		{
			get => getter();
			set => setter(value);
		}
	}
}

namespace System.Activities
{
	/// <summary>A variable's or argument's place in a running instance, with its declared type.</summary>
	internal sealed class BoundLocation : Location
	{
		private readonly Type type;
		private readonly Func<object> getter;
		private readonly Action<object> setter;

		public BoundLocation(Type type, Func<object> getter, Action<object> setter)
		{
			this.type = type;
			this.getter = getter;
			this.setter = setter;
		}

		public override Type LocationType => type;

		protected override object ValueCore
		{
			get => getter();
			set => setter(value);
		}
	}
}
