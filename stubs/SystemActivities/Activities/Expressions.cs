// Stand-in for System.Activities (not in Mono): the simple expression activities: a constant, a
// variable's value and a variable as a place to write to.
namespace System.Activities
{
	public sealed class Literal<T> : CodeActivity<T>
	{
		public Literal()
		{
		}

		public Literal(T value)
		{
			Value = value;
		}

		public T Value { get; set; }

		protected override T Execute(CodeActivityContext context) => Value;

		public override string ToString() => Value?.ToString() ?? "null";
	}

	public sealed class VariableValue<T> : CodeActivity<T>
	{
		public VariableValue()
		{
		}

		public VariableValue(Variable variable)
		{
			Variable = variable;
		}

		public Variable Variable { get; set; }

		protected override T Execute(CodeActivityContext context) => (T)context.GetVariableValue(Variable);
	}

	public sealed class VariableReference<T> : CodeActivity<Location<T>>
	{
		public VariableReference()
		{
		}

		public VariableReference(Variable variable)
		{
			Variable = variable;
		}

		public Variable Variable { get; set; }

		protected override Location<T> Execute(CodeActivityContext context) => context.GetVariableLocation<T>(Variable);
	}
}
