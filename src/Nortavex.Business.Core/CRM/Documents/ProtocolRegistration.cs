/*
 * Records document protocol entries. SaveLog inserts one row per call holding the document id,
 * action type, user, current local time, portal session, and the item's current version.
 * Attachments are skipped unless they are accounting source documents.
 */
namespace Nortavex.Business.CRM.Documents;

using System;
using System.Diagnostics;
using OblaTec.BW2Browser;
using Nortavex.Diagnostics.Extensions;

public class DocumentProtocolLogService : IDocumentProtocolLogService
{
    private static readonly TraceSource ts = new("LegacyTraceSource");

    private readonly Portal portal;

    public DocumentProtocolLogService(Portal portal)
    {
        this.portal = portal;
    }

    public void SaveLog(DocumentProtocol documentProtocol)
    {
        // For example, an attachment that is not an accounting source document writes nothing,
        // while a non-attachment is always logged.
        if (documentProtocol.IsAttachment && !documentProtocol.IsAccountingSourceDocument)
        {
            return;
        }
        try
        {
            using var dbScript = this.portal.CreateTransactionalDBScript();
            dbScript.AddMark("Update Mutations");
            // @1 appears twice: once as the document id and once in the subquery that reads that
            // item's current Item_Version within the same statement.
            dbScript.AddSQL(
                 @"INSERT INTO terpDocumentProtocols (DocumentProtocol_Document_ID, DocumentProtocol_ActionType, DocumentProtocol_User_ID, DocumentProtocol_ExecutionTime, DocumentProtocol_Session_ID, DocumentProtocol_Item_Version) VALUES(@1, @2, @3, @4, @5, (SELECT Item_Version FROM tbw2Items WHERE Item_ID = @1))",
                documentProtocol.DocumentId,
                documentProtocol.DocumentActionType,
                documentProtocol.UserId,
                DateTime.Now,
                this.portal.SessionID);
            dbScript.Execute();
        }
        catch (Exception e)
        {
            // The failure is logged and then rethrown, so callers still see it; the using
            // declaration disposes the script either way.
            ts.Error(e, "Error during recording of the document protocol. Error message: " + e.Message);
            throw;
        }
    }
}

public class DocumentProtocol
{
    public long DocumentId { get; set; }

    public bool IsAttachment { get; set; }

    public bool IsAccountingSourceDocument { get; set; }

    public DocumentActionType DocumentActionType { get; set; }

    public long UserId { get; set; }
}
