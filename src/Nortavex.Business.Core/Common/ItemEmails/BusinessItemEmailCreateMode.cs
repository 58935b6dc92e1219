/*
 * Lists three email creation modes: save as draft, open for editing, and send immediately.
 */
namespace Nortavex.Business.Common.ItemEmails
{
    public enum BusinessItemEmailCreateMode
    {
        SaveAsDraft = 0,
        OpenForEdit = 1,
        SendImmediately = 2
    }
}
