// Contracts of the customer portal's REST API that the client calls and no file held: the
// commands, queries and replies of the document, favorite and web-link endpoints, written from
// their callers in the style of the neighbouring contract files.
namespace Nortavex.CPortalIntegration
{
    using System = global::System;

    /// <summary>
    /// A value to set; a null wrapper leaves the field unchanged.
    /// </summary>
    public partial class Int32Optional
    {
        /// <summary>
        /// An int is never null, so the ignore setting never drops Value when sending: a wrapper
        /// created without setting it sends 0. On reading, DisallowNull still lets the property be
        /// absent, which leaves 0.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("value", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int Value { get; set; }
    }

    /// <summary>
    /// A value to set, null clearing it; a null wrapper leaves the field unchanged.
    /// </summary>
    public partial class Int32NullableOptional
    {
        /// <summary>
        /// A null Value is left out, so a wrapper meant to clear the field travels as an empty
        /// object {}, while one holding 5 travels as {"value":5}. On reading, the ignore setting
        /// skips a JSON null and Value stays null.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("value", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int? Value { get; set; }
    }

    /// <summary>
    /// A value to set; a null wrapper leaves the field unchanged.
    /// </summary>
    public partial class DecimalOptional
    {
        /// <summary>
        /// As with the int wrapper, a decimal is never null, so Value is always written and an
        /// unset wrapper sends 0.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("value", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public decimal Value { get; set; }
    }

    /// <summary>
    /// A value to set; a null wrapper leaves the field unchanged.
    /// </summary>
    public partial class DateTimeOptional
    {
        /// <summary>
        /// Value is a struct, so it is always written and an unset wrapper sends DateTime.MinValue.
        /// With Json.NET's default settings the date goes in ISO 8601 form marked by its Kind: a
        /// UTC value ends in Z, a local one carries its offset, an unspecified one neither.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("value", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.DateTime Value { get; set; }
    }

    /// <summary>
    /// A value to set; a null wrapper leaves the field unchanged.
    /// </summary>
    public partial class StringOptional
    {
        /// <summary>
        /// A null Value is left out and the wrapper goes as {}, while an empty string is sent as
        /// "", so the portal receives two different payloads for them.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("value", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Value { get; set; }
    }

    public enum Gender
    {
    }

    public enum Language
    {
    }

    public enum OrderType
    {
        /// <summary>
        /// As the only member and 0, this is the value of every OrderType field that is never set.
        /// </summary>
        Pain = 0,
    }

    public partial class SalesDocumentRecipientDto
    {
    }

    /// <summary>
    /// Which documents a list query returns: the live ones or those in the recycle bin.
    /// </summary>
    public enum PrimeDocumentStatus
    {
        /// <summary>
        /// Being 0, Active is the value of any field of this type that is left unset.
        /// </summary>
        Active = 0,
        Deleted = 1,
    }

    public enum SerialLetterStatus
    {
        /// <summary>
        /// None is 0 and so the value of an unset status field.
        /// </summary>
        None = 0,
        Manual = 1,
        Automatic = 2,
    }

    /// <summary>
    /// The operations on a document granted to the current user.
    /// </summary>
    [System.Flags]
    public enum DocumentOperations
    {
        /// <summary>
        /// Each member is its own bit, so operations combine with |: View | Edit is 5, and the
        /// recycle bin's Dereference | Restore is 96. Test one with (ops &amp;
        /// DocumentOperations.Edit) != 0; None cannot be tested that way, and HasFlag(None) is true
        /// for every value.
        /// </summary>
        None = 0,
        View = 1,
        ViewData = 2,
        Edit = 4,
        EditData = 8,
        Delete = 16,
        Restore = 32,
        Dereference = 64,
        /// <summary>
        /// The highest bit; a value with all eight members set is 255.
        /// </summary>
        ChangeSecurityAndDocumentOwner = 128,
    }

    public enum DocumentSecurityItemType
    {
        /// <summary>
        /// User is 0, so a DocumentSecurityItem whose Type is never set is sent as a User entry.
        /// </summary>
        User = 0,
        Team = 1,
        Personnel = 2,
        Project = 3,
    }

    public enum DocumentPublicationStatus
    {
        /// <summary>
        /// Unpublished is 0, so a ChangeDocumentPublicationStatusCommand whose status is never set
        /// carries Unpublished.
        /// </summary>
        Unpublished = 0,
        Published = 1,
    }

    /// <summary>
    /// One filter of a document list query.
    /// </summary>
    public interface IPrimeDocumentFilter
    {
    }

    public partial class DocumentSecurityItem
    {
        /// <summary>
        /// Nullable, so an item without an id is sent with no "id" property at all, while ItemId,
        /// Type and both rights are always written, false included.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("id", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int? Id { get; set; }

        [Newtonsoft.Json.JsonProperty("itemId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int ItemId { get; set; }

        [Newtonsoft.Json.JsonProperty("type", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public DocumentSecurityItemType Type { get; set; }

        [Newtonsoft.Json.JsonProperty("canWrite", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool CanWrite { get; set; }

        [Newtonsoft.Json.JsonProperty("canDelete", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool CanDelete { get; set; }
    }

    public partial class UpdateDocumentSecurityCommand
    {
        [Newtonsoft.Json.JsonProperty("id", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int Id { get; set; }

        /// <summary>
        /// A null PrivateDimensionId is left out of the JSON rather than sent as null.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("privateDimensionId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int? PrivateDimensionId { get; set; }

        /// <summary>
        /// A null collection is left out of the JSON, whereas an empty list is sent as [], so the
        /// portal gets different payloads for the two.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("securityItems", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<DocumentSecurityItem> SecurityItems { get; set; }
    }

    public partial class AddDocumentRelationDto
    {
        [Newtonsoft.Json.JsonProperty("itemId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int ItemId { get; set; }
    }

    public partial class AddDocumentRelationCommand
    {
        [Newtonsoft.Json.JsonProperty("documentId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DocumentId { get; set; }

        /// <summary>
        /// Each entry is its own object, so items 1, 2 and 3 go as
        /// [{"itemId":1},{"itemId":2},{"itemId":3}]; a null collection is left out.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("items", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<AddDocumentRelationDto> Items { get; set; }
    }

    public partial class CheckoutDocumentCommand
    {
        [Newtonsoft.Json.JsonProperty("documentId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DocumentId { get; set; }

        /// <summary>
        /// A null Computer is left out of the JSON.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("computer", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Computer { get; set; }
    }

    public partial class UndoCheckoutDocumentCommand
    {
        [Newtonsoft.Json.JsonProperty("documentId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DocumentId { get; set; }
    }

    public partial class ChangeDocumentPublicationStatusCommand
    {
        [Newtonsoft.Json.JsonProperty("documentId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DocumentId { get; set; }

        /// <summary>
        /// Always written, so even Unpublished is sent explicitly as its number rather than left
        /// out.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("documentPublicationStatus", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public DocumentPublicationStatus DocumentPublicationStatus { get; set; }
    }

    public partial class RestoreDocumentFromRecycleBinCommand
    {
        [Newtonsoft.Json.JsonProperty("documentId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DocumentId { get; set; }
    }

    public partial class DeleteDocumentForeverCommand
    {
        [Newtonsoft.Json.JsonProperty("documentId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DocumentId { get; set; }

        /// <summary>
        /// A bool is never null, so leaving it unset sends false explicitly.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("byPassingRecycleBin", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool ByPassingRecycleBin { get; set; }
    }

    public partial class SendToArchiveDocumentCommand
    {
        [Newtonsoft.Json.JsonProperty("documentId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DocumentId { get; set; }
    }

    public partial class RestoreFromArchiveDocumentCommand
    {
        [Newtonsoft.Json.JsonProperty("documentId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DocumentId { get; set; }
    }

    public partial class CopyDocumentCommand
    {
        [Newtonsoft.Json.JsonProperty("documentId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DocumentId { get; set; }

        /// <summary>
        /// Both flags are always written; a command with neither set sends false for each.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("copyRelations", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool CopyRelations { get; set; }

        [Newtonsoft.Json.JsonProperty("copyTags", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool CopyTags { get; set; }
    }

    public partial class CreateEmailWithDocumentCommand
    {
        [Newtonsoft.Json.JsonProperty("documentId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DocumentId { get; set; }
    }

    public partial class CreateEmailWithPdfCommand
    {
        [Newtonsoft.Json.JsonProperty("documentId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DocumentId { get; set; }
    }

    public partial class GetAllowedOperationsResponse
    {
        /// <summary>
        /// A reply without this property leaves None, so every operation reads as not granted.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("documentOperations", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public DocumentOperations DocumentOperations { get; set; }
    }

    public partial class GetCommentCountResponse
    {
        /// <summary>
        /// A reply without "count" reads as 0, the same as a document with no comments.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("count", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int Count { get; set; }
    }

    public partial class GetPrimeDocumentDefaultSecurityResponse
    {
        [Newtonsoft.Json.JsonProperty("securityDimensionId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid SecurityDimensionId { get; set; }

        /// <summary>
        /// Created empty, and on reading the ignore setting skips a JSON null, so the list is empty
        /// rather than null when the reply omits it or sends null. The ids here are long, unlike
        /// the int ids of the commands.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("userIds", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<long> UserIds { get; set; } = new System.Collections.Generic.List<long>();

        /// <summary>
        /// Same as UserIds: absent or null in the reply leaves an empty list.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("teamIds", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<long> TeamIds { get; set; } = new System.Collections.Generic.List<long>();
    }

    public partial class GetDocumentTagsQuery
    {
        [Newtonsoft.Json.JsonProperty("documentId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DocumentId { get; set; }
    }

    public partial class GetDocumentTagsResponse
    {
        [Newtonsoft.Json.JsonProperty("id", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int Id { get; set; }

        /// <summary>
        /// Null when the reply omits the name or sends null for it.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("name", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Name { get; set; }
    }

    public partial class CreateWebLinkCommand
    {
        [Newtonsoft.Json.JsonProperty("documentId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DocumentId { get; set; }

        /// <summary>
        /// A null Text is left out of the JSON.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("text", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Text { get; set; }

        /// <summary>
        /// A null Password is left out of the JSON rather than sent as null.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("password", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Password { get; set; }

        /// <summary>
        /// A null date is left out; a set one is written like DateTimeOptional's value, its Kind
        /// deciding the suffix.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("expirationDate", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.DateTime? ExpirationDate { get; set; }
    }

    public partial class CreateWebLinkResponse
    {
        /// <summary>
        /// A reply without this property reads as 0.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("documentWebAccessId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DocumentWebAccessId { get; set; }

        /// <summary>
        /// Null when the reply carries no link.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("link", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Link { get; set; }
    }

    public partial class AddFavoriteCommand
    {
        [Newtonsoft.Json.JsonProperty("itemId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int ItemId { get; set; }

        /// <summary>
        /// Always written, so an unset version sends 0.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("itemVersion", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int ItemVersion { get; set; }
    }

    public partial class RemoveFavoriteCommand
    {
        [Newtonsoft.Json.JsonProperty("itemId", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int ItemId { get; set; }
    }
}
