/*
 * Declares saving one document protocol entry to a log.
 */
namespace Nortavex.Business.CRM.Documents
{
    public interface IDocumentProtocolLogService
    {
        void SaveLog(DocumentProtocol documentProtocol);
    }
}
