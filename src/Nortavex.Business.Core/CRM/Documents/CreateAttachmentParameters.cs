/*
 * Input for creating an attachment. The constructor requires a parent and a non-empty source file
 * path; document GUID, version, user, inline flag and role are optional and settable afterwards.
 */
namespace Nortavex.Business.CRM.Documents;

using System;
using OblaTec.BW2Browser.BusinessObjects;

public class CreateAttachmentParameters
{
    public CreateAttachmentParameters(IAttachmentParent parent, string fileName)
    {
        this.Parent = parent ?? throw new ArgumentNullException(nameof(parent));
        if (string.IsNullOrEmpty(fileName))
        {
            // The parameter name is used as the exception's message text.
            throw new ArgumentException(nameof(fileName));
        }

        this.SourceFileFullPath = fileName;
    }

    /// <summary>
    /// Wraps the unique id in an AttachmentParent and runs the same checks as the main constructor.
    /// </summary>
    public CreateAttachmentParameters(Nortavex.ObjectModel.ItemUniqueId uniqueId, string fileName)
        : this(new AttachmentParent(uniqueId), fileName)
    {
    }

    public IAttachmentParent Parent { get; }

    public string DocumentGuid { get; set; }

    public string SourceFileFullPath { get; }

    public string Version { get; set; }

    public long UserId { get; set; }

    public bool IsInline { get; set; }

    public long DocumentRoleId { get; set; }
}
