/*
 * Declares data contracts that Newtonsoft.Json maps to and from the camelCase JSON keys named in
 * each JsonProperty attribute. The classes hold no logic and call nothing, so all of their
 * behavior comes from how those attributes steer serialization and deserialization. Value-type
 * members (int, bool, Guid, DateTime) are marked Required.DisallowNull: a missing key leaves the
 * C# default, and a present key must not carry null. Strings, nullable types and collections use
 * Required.Default, so they may be absent or null. NullValueHandling.Ignore drops null members
 * when JSON is written, which only affects those reference and nullable members. The System alias
 * at the top of the namespace makes System.Guid and System.DateTime resolve to the global System
 * namespace, and every class is partial so more members can live in another declaration.
 */
namespace Nortavex.CPortalIntegration
{
    using System = global::System;

	[global::System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public partial class Int32ExtendedValue
    {
        /// <summary>
        /// Holds an int together with ordering data and a group flag. All four members are value
        /// types, so writing always emits every key, because none can be null for
        /// NullValueHandling.Ignore to skip. Reading {"value":7} gives Value 7, OrderPosition 0,
        /// the zero value of OrderType and IsGroup false.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("value", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int Value { get; set; }
        
        /// <summary>
        /// Nothing here checks the range or uniqueness of this number, so negative or repeated
        /// positions pass through unchanged.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("orderPosition", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public int OrderPosition { get; set; }
        
        /// <summary>
        /// No converter attribute sits on this property, so the JSON form of OrderType is decided
        /// by the serializer settings in use.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("orderType", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public OrderType OrderType { get; set; }
        
        /// <summary>
        /// False is written as false rather than left out, so a receiver cannot tell a deliberate
        /// false from a default one.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("isGroup", Required = Newtonsoft.Json.Required.DisallowNull, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool IsGroup { get; set; }
    }
    
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public partial class LinkQuestionsCommand
    {
        /// <summary>
        /// Both ids default to 0 when their keys are missing. Nothing here rejects a QuestionId
        /// equal to RelatedQuestionId, so such a request serializes as it stands.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("questionId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int QuestionId { get; set; }

        /// <summary>
        /// DisallowNull only forbids an explicit null; an absent "relatedQuestionId" still
        /// deserializes without error and leaves 0.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("relatedQuestionId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int RelatedQuestionId { get; set; }
    }
    
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public partial class LocalizedTextDto
    {
        /// <summary>
        /// Holds one optional string per language key. Nulls are skipped on write, so a value with
        /// only English set serializes as a single "english" key, while an empty string is not null
        /// and is still written. On read, any language that is absent or null stays null, so each
        /// one must be null-checked before use.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("english", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string English { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("german", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string German { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("french", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string French { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("italian", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Italian { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("spanish", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Spanish { get; set; }
    }
    
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public partial class LockItemCommand
    {
        /// <summary>
        /// Identifies an item by two integer ids plus a session Guid. All three are value types, so
        /// they are always serialized, and a missing key leaves the matching member at its default
        /// value rather than null.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("itemId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int ItemId { get; set; }

        /// <summary>
        /// Nothing here ties this id to ItemId; the pair is sent exactly as set.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("itemBusinessObjectInfoId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int ItemBusinessObjectInfoId { get; set; }

        /// <summary>
        /// Guid is written by Newtonsoft.Json as a JSON string, and reading parses such a string
        /// back into a Guid.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("sessionGuid", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid SessionGuid { get; set; }
    }
    
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public partial class PeriodDto
    {
        /// <summary>
        /// Both ends are nullable, so a period can be left open by omitting either key. With
        /// StartDate set and EndDate null, writing emits only "startDate". Nothing here checks that
        /// StartDate comes before EndDate.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("startDate", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.DateTime? StartDate { get; set; }

        /// <summary>
        /// The date text format on read and write follows the serializer's DateTime settings, since
        /// no converter is attached to this property.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("endDate", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.DateTime? EndDate { get; set; }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public partial class ProductDto
    {
        /// <summary>
        /// Id is the only member that is a value type. A missing "id" key therefore gives 0, while
        /// every other member stays null.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("id", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int Id { get; set; }

        /// <summary>
        /// Name, Unit, Text and Remarks are independent optional strings; null ones are left out of
        /// written JSON.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("name", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Name { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("unit", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Unit { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("text", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Text { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("remarks", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Remarks { get; set; }

        /// <summary>
        /// This id is int?, so a missing key or a null stays null here. ProductLineDto.TaxcodeId is
        /// a plain int, so copying this value there needs an explicit choice for null, because int?
        /// does not convert implicitly to int.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("taxcodeId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int? TaxcodeId { get; set; }

        /// <summary>
        /// Nothing keeps TaxcodeName in step with TaxcodeId; either may be set while the other is
        /// null.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("taxcodeName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string TaxcodeName { get; set; }
    }
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public partial class ProductLineDto
    {
        /// <summary>
        /// Id and ProductId are value types, so a missing key gives 0. ProductName is carried
        /// separately and is not looked up from ProductId here.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("id", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int Id { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("productId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int ProductId { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("productName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string ProductName { get; set; }

        /// <summary>
        /// Position is a string, not a number. If positions are compared as text, "10" sorts before
        /// "9" under ordinal comparison.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("position", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Position { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("text", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Text { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("remarks", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Remarks { get; set; }

        /// <summary>
        /// Quantity, Price and Amount are independent nullable values. Nothing here computes Amount
        /// from Quantity and Price or checks that they agree, so each value is kept exactly as
        /// received. Null means the key was absent or null, which is distinct from 0.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("quantity", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public double? Quantity { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("unit", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Unit { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("price", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public double? Price { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("amount", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public double? Amount { get; set; }

        /// <summary>
        /// The discount percentage, discount amount and pre-discount amount are stored side by
        /// side. No member is derived from another here, so changing one does not update the
        /// others.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("discountPercent", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public double? DiscountPercent { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("amountDiscount", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public double? AmountDiscount { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("amountBeforeDiscount", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public double? AmountBeforeDiscount { get; set; }

        /// <summary>
        /// AmountTax is carried as received and is not computed from TaxcodeId.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("amountTax", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public double? AmountTax { get; set; }

        /// <summary>
        /// Unlike the nullable TaxcodeId in ProductDto, this one is a plain int. A missing key
        /// becomes 0 and the value is always written out.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("taxcodeId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int TaxcodeId { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("taxcodeName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string TaxcodeName { get; set; }

        /// <summary>
        /// A non-nullable int: a missing key becomes 0, and the value is always serialized.
        /// FinancialAccountName is a separate optional string that nothing keeps in step with it.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("financialAccountId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int FinancialAccountId { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("financialAccountName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string FinancialAccountName { get; set; }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public partial class QuestionResponse
    {
        /// <summary>
        /// AnswersCount, Id and ViewCount are ints and default to 0 when their keys are absent. The
        /// person-related ids are int?, so they stay null when absent.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("answersCount", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int AnswersCount { get; set; }

        /// <summary>
        /// Each id/name pair, such as AssigneeId and AssigneeName, is independent, and nothing
        /// enforces that both are present together.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("assigneeId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int? AssigneeId { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("assigneeName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string AssigneeName { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("id", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int Id { get; set; }

        /// <summary>
        /// If these keys are missing, both IsDeleted and Private read as false.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("isDeleted", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool IsDeleted { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("private", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool Private { get; set; }

        /// <summary>
        /// ProductVariantId and StatusDimensionId are optional ids that stay null when absent and
        /// are left out of written JSON when null.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("productVariantId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int? ProductVariantId { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("remarks", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Remarks { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("statusDimensionId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int? StatusDimensionId { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("subject", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Subject { get; set; }

        /// <summary>
        /// SubmissionDate is not nullable, so a response without "submissionDate" deserializes to
        /// DateTime.MinValue rather than null.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("submissionDate", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.DateTime SubmissionDate { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("submitterId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int? SubmitterId { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("submitterName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SubmitterName { get; set; }

        /// <summary>
        /// The submitter appears twice, once by SubmitterId and once by SubmitterEmployeeId. Each
        /// has its own name field, and any of the four may be null independently.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("submitterEmployeeId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int? SubmitterEmployeeId { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("submitterEmployeeName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SubmitterEmployeeName { get; set; }

        /// <summary>
        /// Nothing here checks that this count is non-negative.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("viewCount", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int ViewCount { get; set; }

        /// <summary>
        /// CanEditAllProperties and CanEdit are separate flags. Nothing here makes one imply the
        /// other, and both read as false when absent.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("canEditAllProperties", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool CanEditAllProperties { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("canEdit", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool CanEdit { get; set; }
    }
    
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public partial class RemoveDocumentRelationCommand
    {
        /// <summary>
        /// DocumentId defaults to 0 when missing. ItemIds may be null, and a null collection is
        /// left out of written JSON while an empty one is written as [].
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("documentId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DocumentId { get; set; }

        /// <summary>
        /// Read data without "itemIds" leaves this null, so it must be null-checked before
        /// iterating. Duplicate ids are kept as given.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("itemIds", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<int> ItemIds { get; set; }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public partial class RemoveTagCommand
    {
        /// <summary>
        /// Both ids are required to be non-null when present and default to 0 when absent.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("questionId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int QuestionId { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("tagId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int TagId { get; set; }
    }
    
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public partial class RequestCampaignSubscriptionConfirmationCommand
    {
        /// <summary>
        /// A null Token is omitted from written JSON, while CampaignId is always written.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("token", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Token { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("campaignId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int CampaignId { get; set; }
    }
    
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public partial class RoleDto
    {
        /// <summary>
        /// A missing "id" gives 0 and a missing "name" leaves Name null.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("id", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int Id { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("name", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Name { get; set; }
    }
    
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public partial class SecurityItem
    {
        /// <summary>
        /// Two permission flags plus three integer ids. Any absent flag reads as false and any
        /// absent id reads as 0.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("canWrite", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool CanWrite { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("canDelete", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool CanDelete { get; set; }

        /// <summary>
        /// TypeDimensionId, ItemId and Id are separate ints, and nothing here checks how they
        /// relate to each other.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("typeDimensionId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int TypeDimensionId { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("itemId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int ItemId { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("id", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int Id { get; set; }
    }
    
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public partial class SendDocumentToRecycleBinCommand
    {
        /// <summary>
        /// DocumentId and LockGuid are always written. Reason is optional and is omitted when null.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("documentId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int DocumentId { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("reason", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Reason { get; set; }

        /// <summary>
        /// A missing "lockGuid" key leaves LockGuid at its default value, because the Guid type
        /// cannot be null.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("lockGuid", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid LockGuid { get; set; }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public partial class SendSalesDocumentCommand
    {
        /// <summary>
        /// SendAsAttachment reads as false when its key is missing, and is always written.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("salesDocumentId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public int SalesDocumentId { get; set; }

        [global::Newtonsoft.Json.JsonPropertyAttribute("sendAsAttachment", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public bool SendAsAttachment { get; set; }

        /// <summary>
        /// Null Recipients is omitted from written JSON while an empty collection is written as [].
        /// Each element is serialized according to the attributes of SalesDocumentRecipientDto.
        /// </summary>
        [global::Newtonsoft.Json.JsonPropertyAttribute("recipients", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.Generic.ICollection<SalesDocumentRecipientDto> Recipients { get; set; }
    }
}
