/*
 * Chain of rules: Execute either fills the result or calls ExecuteNext, which forwards to the rule
 * linked by SetNext and does nothing when none is linked.
 */
namespace Nortavex.Business.Products.PriceCalculator
{
    public abstract class Rule<S, P> 
        where S : PriceCalculatorSourceBase
        where P : PriceCalculatorParametersBase
    {
        protected Rule<S, P> Next = null;

        public abstract void Execute(PriceAndDiscount result, S source, P parameters);

        public void SetNext(Rule<S, P> rule) => Next = rule;

        protected void ExecuteNext(PriceAndDiscount result, S source, P parameters)
        {
            if (Next != null)
                Next.Execute(result, source, parameters);
        }
    }
}
