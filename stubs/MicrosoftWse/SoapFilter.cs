// Stand-in for Microsoft.Web.Services3.SoapFilter (WSE 3.0, no registry serves it): a step that
// works on an outgoing SOAP envelope.
namespace Microsoft.Web.Services3
{
    public abstract class SoapFilter
    {
        public abstract SoapFilterResult ProcessMessage(SoapEnvelope envelope);
    }
}
