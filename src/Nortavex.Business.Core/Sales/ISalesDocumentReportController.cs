/*
 * GeneratePreview takes no arguments, so the sales document must be supplied through Init.
 */
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.Sales
{
    public interface ISalesDocumentReportController
    {
        void Init(BusinessItem document);
        void GeneratePreview();
    }
}
