namespace Nortavex.Business.CRM.Documents
{
    /// <summary>A customer's own IDocumentDragAndDropService that another part registers in the container; when one is
    /// registered, Startup serves IDocumentDragAndDropService with it in place of the built-in one.</summary>
    public interface ICustomDocumentDragAndDropService : IDocumentDragAndDropService
    {
    }
}
