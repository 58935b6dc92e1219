// Stand-in for Microsoft.VisualBasic.Activities (System.Activities, not in Mono): expressions
// written in Visual Basic, as a workflow's XAML holds them ("[x = 1]"). Evaluated by
// VisualBasicEvaluator, which knows the simple kind of expression: names, literals, operators,
// members.
using System;
using System.Activities;

namespace Microsoft.VisualBasic.Activities
{
	public sealed class VisualBasicValue<TResult> : CodeActivity<TResult>
	{
		public VisualBasicValue()
		{
		}

		public VisualBasicValue(string expressionText)
		{
			ExpressionText = expressionText;
		}

		public string ExpressionText { get; set; }

		protected override TResult Execute(CodeActivityContext context)
		{
			var value = VisualBasicEvaluator.Evaluate(ExpressionText, context.NamesInScope());
			return (TResult)WorkflowExecutorAccess.Coerce(value, typeof(TResult));
		}

		public override string ToString() => "[" + ExpressionText + "]";
	}

	/// <summary>An expression naming a place (a variable or argument) a value is written to.</summary>
	public sealed class VisualBasicReference<TResult> : CodeActivity<Location<TResult>>
	{
		public VisualBasicReference()
		{
		}

		public VisualBasicReference(string expressionText)
		{
			ExpressionText = expressionText;
		}

		public string ExpressionText { get; set; }

		protected override Location<TResult> Execute(CodeActivityContext context)
		{
			var location = VisualBasicEvaluator.Locate(ExpressionText, context.NamesInScope());
			return WorkflowExecutorAccess.Typed<TResult>(location);
		}

		public override string ToString() => "[" + ExpressionText + "]";
	}
}
