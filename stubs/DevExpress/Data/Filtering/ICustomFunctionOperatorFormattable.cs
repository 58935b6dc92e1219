// Stand-in for DevExpress.Data.Filtering.ICustomFunctionOperator and
// ICustomFunctionOperatorFormattable (no registry serves DevExpress): a function the criteria
// language calls by name once it is registered with CriteriaOperator.RegisterCustomFunction.
using System;

namespace DevExpress.Data.Filtering
{
    public interface ICustomFunctionOperator
    {
        string Name { get; }

        object Evaluate(params object[] operands);

        Type ResultType(params Type[] operands);
    }

    public interface ICustomFunctionOperatorFormattable : ICustomFunctionOperator
    {
        string Format(Type providerType, params string[] operands);
    }
}
