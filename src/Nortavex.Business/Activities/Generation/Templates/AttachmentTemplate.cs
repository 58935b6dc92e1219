namespace Nortavex.Business.Activities.Generation.Templates
{
    /// <summary>
    /// Represents an attachment of a template.
    /// </summary>
    public class AttachmentTemplate
    {
        public string Guid { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public int Size { get; set; }
        public long LanguageId { get; set; }
        public string Subject { get; set; }

        public string WordAutomationConfigurationXml { get; set; }

        // for serial letters only
        public long SerialLetterStatusDimensionId { get; set; }
    }
}
