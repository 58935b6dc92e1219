/*
 * A processing builder that also exposes a collection of documents for clearing.
 */
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Builders
{
    public interface IClearingBuilder : IProcessingBuilder
    {
        ClearingDocumentCollection DocumentsForClearing { get; }
    }
}
