// Stand-in for Microsoft.Web.Services3.SoapFilterResult (WSE 3.0, no registry serves it).
namespace Microsoft.Web.Services3
{
    public enum SoapFilterResult
    {
        Continue
    }
}
