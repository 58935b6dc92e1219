// Stand-in for System.Activities (not in Mono): an activity's argument. Its value lives in the
// running ActivityInstance; an In argument's expression is evaluated in the parent's scope before
// the activity runs, an Out argument's reference receives the value when the activity closes.
namespace System.Activities
{
	public enum ArgumentDirection
	{
		In,
		Out,
		InOut
	}

	public abstract class Argument
	{
		internal Argument()
		{
		}

		public abstract Type ArgumentType { get; }

		public abstract ArgumentDirection Direction { get; }

		/// <summary>The value (In) or the place to write it to (Out, InOut).</summary>
		public ActivityWithResult Expression { get; protected set; }

		public object Get(ActivityContext context) => context.GetArgumentValue(this);

		public void Set(ActivityContext context, object value) => context.SetArgumentValue(this, value);

		internal object DefaultValue => ArgumentType.IsValueType ? Activator.CreateInstance(ArgumentType) : null;

		public static Argument Create(Type type, ArgumentDirection direction)
		{
			var generic = direction == ArgumentDirection.In ? typeof(InArgument<>) : direction == ArgumentDirection.Out ? typeof(OutArgument<>) : typeof(InOutArgument<>);
			return (Argument)Activator.CreateInstance(generic.MakeGenericType(type));
		}

		internal static Argument Create(Type type, ArgumentDirection direction, ActivityWithResult expression)
		{
			var argument = Create(type, direction);
			argument.Expression = expression;
			return argument;
		}
	}

	public abstract class InArgument : Argument
	{
		public override ArgumentDirection Direction => ArgumentDirection.In;
	}

	public abstract class OutArgument : Argument
	{
		public override ArgumentDirection Direction => ArgumentDirection.Out;
	}

	public abstract class InOutArgument : Argument
	{
		public override ArgumentDirection Direction => ArgumentDirection.InOut;
	}

	/// <summary>
	/// Only the constant, activity and variable forms exist here. System.Activities can also build
	/// an InArgument from a lambda expression or a DelegateArgument.
	/// </summary>
	public sealed class InArgument<T> : InArgument
	{
		public InArgument()
		{
		}

		public InArgument(T constValue)
		{
			Expression = new Literal<T>(constValue);
		}

		public InArgument(Activity<T> expression)
		{
			Expression = expression;
		}

		public InArgument(Variable variable)
		{
			Expression = new VariableValue<T>(variable);
		}

		public new Activity<T> Expression
		{
			get => (Activity<T>)base.Expression;
			set => base.Expression = value;
		}

		public override Type ArgumentType => typeof(T);

		public new T Get(ActivityContext context) => (T)context.GetArgumentValue(this);

		public static implicit operator InArgument<T>(T constValue) => new InArgument<T>(constValue);

		public static implicit operator InArgument<T>(Activity<T> expression) => new InArgument<T>(expression);

		public static implicit operator InArgument<T>(Variable variable) => new InArgument<T>(variable);
	}

	/// <summary>
	/// This class also lacks the lambda and DelegateArgument forms. There is no implicit conversion
	/// from Activity&lt;Location&lt;T&gt;&gt;, which System.Activities provides.
	/// </summary>
	public sealed class OutArgument<T> : OutArgument
	{
		public OutArgument()
		{
		}

		public OutArgument(Activity<Location<T>> expression)
		{
			Expression = expression;
		}

		public OutArgument(Variable variable)
		{
			Expression = new VariableReference<T>(variable);
		}

		public new Activity<Location<T>> Expression
		{
			get => (Activity<Location<T>>)base.Expression;
			set => base.Expression = value;
		}

		public override Type ArgumentType => typeof(T);

		public new T Get(ActivityContext context) => (T)context.GetArgumentValue(this);

		public void Set(ActivityContext context, T value) => context.SetArgumentValue(this, value);

		public static implicit operator OutArgument<T>(Variable variable) => new OutArgument<T>(variable);
	}

	public sealed class InOutArgument<T> : InOutArgument
	{
		public InOutArgument()
		{
		}

		public InOutArgument(Activity<Location<T>> expression)
		{
			Expression = expression;
		}

		public InOutArgument(Variable variable)
		{
			Expression = new VariableReference<T>(variable);
		}

		public new Activity<Location<T>> Expression
		{
			get => (Activity<Location<T>>)base.Expression;
			set => base.Expression = value;
		}

		public override Type ArgumentType => typeof(T);

		public new T Get(ActivityContext context) => (T)context.GetArgumentValue(this);

		public void Set(ActivityContext context, T value) => context.SetArgumentValue(this, value);

		public static implicit operator InOutArgument<T>(Variable variable) => new InOutArgument<T>(variable);
	}

	[AttributeUsage(AttributeTargets.Property)]
	public sealed class RequiredArgumentAttribute : Attribute
	{
	}
}
