namespace Nortavex.CPortalIntegration
{
	using System = global::System;
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertDocumentCommand 
	{
	    
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("id", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? Id { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("name", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Name { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("type", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Type { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("documentVersion", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string DocumentVersion { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("subject", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Subject { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("description", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Description { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("isInvalid", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public bool IsInvalid { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("versionsAutoSave", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public bool VersionsAutoSave { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("privateDimensionId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? PrivateDimensionId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("flagDimensionId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? FlagDimensionId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("priorityDimensionId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? PriorityDimensionId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("languageDimensionId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? LanguageDimensionId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("isAttachment", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public bool IsAttachment { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("revision", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Revision { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("bit01", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public bool Bit01 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("bit02", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public bool Bit02 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("bit03", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public bool Bit03 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("bit04", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public bool Bit04 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("bit05", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public bool Bit05 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("bit06", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public bool Bit06 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("bit07", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public bool Bit07 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("bit08", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public bool Bit08 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("integer01", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int Integer01 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("integer02", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int Integer02 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("integer03", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int Integer03 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("integer04", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int Integer04 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("integer05", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int Integer05 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("integer06", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int Integer06 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("integer07", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int Integer07 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("integer08", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int Integer08 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("money01", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public double Money01 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("money02", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public double Money02 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("money03", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public double Money03 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("money04", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public double Money04 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("money05", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public double Money05 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("money06", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public double Money06 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("date01", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public System.DateTime? Date01 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("date02", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public System.DateTime? Date02 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("list01DimensionId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? List01DimensionId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("list02DimensionId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? List02DimensionId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("list03DimensionId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? List03DimensionId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("list04DimensionId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? List04DimensionId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("list05DimensionId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? List05DimensionId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("list06DimensionId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? List06DimensionId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("varchar01", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Varchar01 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("varchar02", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Varchar02 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("item01ItemId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? Item01ItemId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("item02ItemId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? Item02ItemId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("text01", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Text01 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("text02", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Text02 { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("securityItems", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public System.Collections.Generic.ICollection<DocumentSecurityItem> SecurityItems { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("lockGuid", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public System.Guid LockGuid { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("serialLetterStatusId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? SerialLetterStatusId { get; set; }
	}
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertDocumentCommentCommand 
	{
	    
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("id", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? Id { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("parentId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? ParentId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("text", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Text { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("flagDimensionId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? FlagDimensionId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("priorityDimensionId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? PriorityDimensionId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("documentId", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int DocumentId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("nodeOrder", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int NodeOrder { get; set; }
	}
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertDocumentResponse 
	{
	    
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("id", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int Id { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("boid", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int Boid { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("guid", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public System.Guid Guid { get; set; }
	}
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertDocumentTagCommand 
	{
	    
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("tagIds", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public System.Collections.Generic.ICollection<int> TagIds { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("documentId", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int DocumentId { get; set; }
	}
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertManualProductLineCommand 
	{
	    
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("id", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? Id { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("salesDocumentId", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int SalesDocumentId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("quantity", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public double Quantity { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("price", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public double? Price { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("discountPercent", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public double? DiscountPercent { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("text", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Text { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("remarks", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Remarks { get; set; }
	}
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertNamedUserSettingCommand 
	{
	    
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("name", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Name { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("value", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Value { get; set; }
	}
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertPaymentConditionsCommand 
	{
	    
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("id", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? Id { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("code", Required=Newtonsoft.Json.Required.AllowNull)]
	    public string Code { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("discountDays", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int DiscountDays { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("discountPercent", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public double DiscountPercent { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("daysNet", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int DaysNet { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("dateDueEditable", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public bool DateDueEditable { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("name", Required=Newtonsoft.Json.Required.Always)]
	    [System.ComponentModel.DataAnnotations.Required()]
	    public LocalizedTextDto Name { get; set; } = new LocalizedTextDto();
	}
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertProductLineCommand 
	{
	    
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("id", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? Id { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("salesDocumentId", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int SalesDocumentId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("productId", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int ProductId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("quantity", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public double Quantity { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("price", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public double? Price { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("discountPercent", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public double? DiscountPercent { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("text", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Text { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("remarks", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Remarks { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("taxcodeId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? TaxcodeId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("financialAccountId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? FinancialAccountId { get; set; }
	}
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertQuestionCommand 
	{
	    
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("subject", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Subject { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("private", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public bool Private { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("statusDimensionId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? StatusDimensionId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("assigneeId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? AssigneeId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("id", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? Id { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("productVariantId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? ProductVariantId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("remarks", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Remarks { get; set; }
	}
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertServiceOrderProductLineCommand 
	{
	    
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("id", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? Id { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("serviceOrderId", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int ServiceOrderId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("productId", Required=Newtonsoft.Json.Required.DisallowNull, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int ProductId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("quantity", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public double? Quantity { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("price", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public double? Price { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("discountPercent", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public double? DiscountPercent { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("text", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Text { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("remarks", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public string Remarks { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("taxcodeId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? TaxcodeId { get; set; }
	    
	    [Newtonsoft.Json.JsonPropertyAttribute("financialAccountId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
	    public int? FinancialAccountId { get; set; }
	}
}
