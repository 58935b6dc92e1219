// Stand-in for Microsoft.Web.Services3.Design.Policy (WSE 3.0, no registry serves it): the
// assertions a client proxy applies to its requests.
using System.Collections.ObjectModel;

namespace Microsoft.Web.Services3.Design
{
    public class Policy
    {
        public Policy(PolicyAssertion[] assertions)
        {
            this.Assertions = new Collection<PolicyAssertion>();
            foreach (PolicyAssertion assertion in assertions)
                this.Assertions.Add(assertion);
        }

        public Collection<PolicyAssertion> Assertions { get; private set; }
    }
}
