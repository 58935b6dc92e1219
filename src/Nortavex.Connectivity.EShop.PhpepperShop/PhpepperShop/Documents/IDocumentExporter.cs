/*
 * Declares one export step that takes product documents and a document writer and returns the
 * export result.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Documents
{
    using ExportWriters;

    public interface IDocumentExporter
    {
        DocumentExportResult Export(ProductDocuments productDocuments, ExportDocumentWriter documentWriter);
    }
}
