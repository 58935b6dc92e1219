// Stand-in for Microsoft.Web.Services3.Design.PolicyAssertion (WSE 3.0, no registry serves it):
// one requirement of a policy, met on the client by the filter it makes for outgoing messages.
namespace Microsoft.Web.Services3.Design
{
    public abstract class PolicyAssertion
    {
        /// <summary>
        /// The filter run on each outgoing request, or null where the assertion needs none.
        /// </summary>
        public abstract SoapFilter CreateClientOutputFilter(FilterCreationContext context);
    }
}
