/*
 * Settable input for creating a document. Apart from the preset values below, members keep their
 * type defaults until a caller fills them.
 */
namespace Nortavex.Business.CRM.Documents;

using OblaTec.BW2Browser;

public class CreateDocumentParameters
{
    public CreateDocumentParameters()
    {
        // Starts with the serial letter status set to the "none" dimension rather than 0.
        SerialLetterStatusId = Constants.DocumentManagement.Dimensions.NoneSerialLetterStatus.Id;
        // The fresh settings object has PrivateDimensionId 0 and SecuritySettings null until
        // SetSecurity is called on it.
        this.DocumentSecuritySettings = new DocumentSecuritySettings();
    }


    /// <summary>
    /// Original file location.
    /// </summary>
    public string SourceFileFullPath { get; set; }

    /// <summary>
    /// File name to be shown to the user when opening it.
    /// </summary>
    public string SourceFileDisplayName { get; set; }
    
    public string Name { get; set; }

    public string Type { get; set; }

    public string DocumentVersion { get; set; } = "0.0.0.0";

    public string Subject { get; set; }

    public long SerialLetterStatusId { get; set; }

    public string SerialLetterConfig { get; set; }

    public bool VersionsAutoSave { get; set; }

    public long LanguageDimensionId { get; set; }

    public long OwnerId { get; set; }

    public long FlagDimensionId { get; set; }

    public string Description { get; set; }

    public bool IsInvalid { get; set; }

    public long PriorityDimensionId { get; set; }

    public DocumentSecuritySettings DocumentSecuritySettings { get; set; }
}
