/*
 * Declares handling of serial letter document infos: creating and reading them by document id,
 * writing them to a local file, and linking, unlinking and refreshing their data.
 */
using OblaTec.BW2Browser.Tools.OfficeIntegration.Word;
using System.Threading.Tasks;

namespace Nortavex.Business.CRM.Documents
{
    public interface ISerialLetterDocumentService
    {
        Task<string> GetCreatedDocumentInfosAsync(long documentId, string fileName);
        Task CreateDocumentInfosAsync(long documentId, string localDocumentFilePath, string configurationXML, long extractionLanguageId = 0);
        void WriteDocumentInfos(string localDocumentFilePath, string data);

        void LinkDocumentInfos(Document document, string documentFilePath);

        void UnlinkDocumentInfos(Document document);
        /// <summary>
        /// Unlinks by file path instead of by an open Word document.
        /// </summary>
        void UnlinkDocumentInfos(string filePath);

        Task<string> RefreshSerialLetterDataAsync(long id, string filePath);
    }
}
