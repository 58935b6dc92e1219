// Stand-in for the Subsembly EBICS client library (no registry serves it): order parameters of
// BTU (upload) and BTD (download) orders; each writes itself into the request.
using System;
using Subsembly.EBICS.Request;

namespace Subsembly.EBICS
{
    public abstract class EbicsOrderParams
    {
        public EbicsService Service { get; set; }

        internal virtual void WriteTo(EbicsRequest aRequest)
        {
            aRequest.Service = Service;
        }
    }

    public class EbicsBTUOrderParams : EbicsOrderParams
    {
        public string FileName { get; set; }

        internal override void WriteTo(EbicsRequest aRequest)
        {
            base.WriteTo(aRequest);
            aRequest.FileName = FileName;
        }
    }

    public class EbicsBTDOrderParams : EbicsOrderParams
    {
        public EbicsBTDOrderParams()
        {
        }

        public EbicsBTDOrderParams(DateTime tStart, DateTime tEnd)
        {
            StartDate = tStart;
            EndDate = tEnd;
        }

        public DateTime? StartDate { get; set; }
        public DateTime? EndDate { get; set; }

        internal override void WriteTo(EbicsRequest aRequest)
        {
            base.WriteTo(aRequest);
            aRequest.StartDate = StartDate;
            aRequest.EndDate = EndDate;
        }
    }
}
