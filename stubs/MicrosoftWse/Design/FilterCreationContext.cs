// Stand-in for Microsoft.Web.Services3.Design.FilterCreationContext (WSE 3.0, no registry serves
// it): what an assertion is told when its filter is made.
namespace Microsoft.Web.Services3.Design
{
    public class FilterCreationContext
    {
    }
}
