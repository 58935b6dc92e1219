/*
 * Forms the base for rules linked into a chain. A rule can pass the shared result, source and
 * parameters on to its successor.
 */
namespace Nortavex.Business.Products.ServicePriceCalculator.Rules
{
    public abstract class Rule
    {
        protected Rule Next;

        public abstract void Execute(ServicePriceInfo result, ServicePriceCalculatorSource source, ServicePriceCalculatorParameters parameters);

        public void SetNext(Rule rule) => Next = rule;

        protected void ExecuteNext(ServicePriceInfo result, ServicePriceCalculatorSource source, ServicePriceCalculatorParameters parameters)
        {
            // The last rule has no successor, so the chain stops here.
            if (Next != null)
            {
                Next.Execute(result, source, parameters);
            }
        }
    }
}
