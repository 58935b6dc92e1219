namespace Nortavex.CPortalIntegration
{
	#pragma warning disable 108 // Disable "CS0108 '{derivedDto}.ToJson()' hides inherited member '{dtoBase}.ToJson()'. Use the new keyword if hiding was intended." 
	#pragma warning disable 114 // Disable "CS0114 '{derivedDto}.RaisePropertyChanged(String)' hides inherited member 'dtoBase.RaisePropertyChanged(String)'. To make the current member override that implementation, add the override keyword. Otherwise add the new keyword." 
	#pragma warning disable 472 // Disable "CS0472 The result of the expression is always 'false' since a value of type 'Int32' is never equal to 'null' of type 'Int32?'
	#pragma warning disable 618 // Disable "CS0618 '{member}' is obsolete"

	using System = global::System;

	/// <summary>
	/// Defines a duration of a service as task in a data base.
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpdateServiceTimeCommand
	{
		/// <summary>
		/// ID of the service time
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("id", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int Id { get; set; }

		/// <summary>
		/// Dimension which defines the priority for the service time if they are intercepting. The priority is spread from 1 to n where 1 is the lowest priority and n the highest.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("priorityDimensionId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public Int32NullableOptional PriorityDimensionId { get; set; }

		/// <summary>
		/// Dimension which defines if service time should be highlighted in the calendar.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("flagDimensionId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public Int32NullableOptional FlagDimensionId { get; set; }

		/// <summary>
		/// Date on which work is performed.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("dateStart", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public DateTimeOptional DateStart { get; set; }

		/// <summary>
		/// End time of the service.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("dateEnd", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public DateTimeOptional DateEnd { get; set; }

		/// <summary>
		/// Employee doing the work.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("employeeId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public Int32Optional EmployeeId { get; set; }

		/// <summary>
		/// Serialization leaves this key out when the reference is null. On deserialization an
		/// explicit JSON null for "projectId" throws, because DisallowNull accepts a missing key
		/// but not a null value. The same applies to every other property in this command that has
		/// these settings.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("projectId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public Int32NullableOptional ProjectId { get; set; }

		/// <summary>
		/// Same rules as "projectId": a null reference is omitted when written, and a literal null
		/// in incoming JSON is rejected. To leave the value unchanged, leave the key out.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("projectTaskId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public Int32NullableOptional ProjectTaskId { get; set; }

		/// <summary>
		/// Product variant ID.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("productVariantId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public Int32Optional ProductVariantId { get; set; }

		/// <summary>
		/// Total time spent on the task in hours.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("duration", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public DecimalOptional Duration { get; set; }

		/// <summary>
		/// Accounted duration in hours.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("accountedDuration", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public DecimalOptional AccountedDuration { get; set; }

		/// <summary>
		/// Clearable duration in hours.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("clearableDuration", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public DecimalOptional ClearableDuration { get; set; }

		/// <summary>
		/// Prize of the service service in foreign currency.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("prize", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public DecimalOptional Prize { get; set; }

		/// <summary>
		/// Cost prize.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("costPrize", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public DecimalOptional CostPrize { get; set; }

		/// <summary>
		/// Contains a description about the work which has been accomplished.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("remarks", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public StringOptional Remarks { get; set; }

		/// <summary>
		/// Currency rate applied to the provided 'prize'.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("inputCurrencyRate", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public DecimalOptional InputCurrencyRate { get; set; }


	}

	/// <summary>
	/// User detail update. Name fields use Required.Default, so they may be missing or null. Gender
	/// and Language are value types, so they are always serialized.
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpdateUserDetailCommand
	{
		/// <summary>
		/// With Required.Default and NullValueHandling.Ignore, a null FirstName is dropped from the
		/// JSON rather than sent as null, so it can't clear the name through this property. On
		/// read, both a missing key and an explicit null are accepted.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("firstName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string FirstName { get; set; }

		/// <summary>
		/// Follows the same rules as FirstName: a null is omitted when written, and a missing or
		/// null key is accepted when read.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("lastName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string LastName { get; set; }

		/// <summary>
		/// Gender is a value type, so it is never null, and NullValueHandling.Ignore never drops
		/// it. It is always written, and an unset instance sends the enum's default (zero) value.
		/// DisallowNull rejects a JSON null for "gender" when read.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("gender", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public Gender Gender { get; set; }

		/// <summary>
		/// Same as Gender: always serialized, with the enum's default value if never assigned. A
		/// JSON null for "language" fails deserialization.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("language", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public Language Language { get; set; }


	}

	/// <summary>
	/// Sample model for file uploads
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UploadFile
	{
		/// <summary>
		/// Id is a non-nullable int, so it is always written. An instance whose Id was never set
		/// sends 0. A JSON null for "id" is rejected, and a missing "id" leaves the property at 0.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("id", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int Id { get; set; }

		/// <summary>
		/// Required.AllowNull makes "file" mandatory: a JSON payload without this key fails
		/// deserialization, but an explicit null is accepted. With no NullValueHandling set, a null
		/// array is written as JSON null instead of being omitted. Newtonsoft.Json serializes a
		/// byte[] as a base64 string, so the JSON is about four thirds the size of the raw bytes.
		/// For example, 3 bytes become 4 characters.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("file", Required = global::Newtonsoft.Json.Required.AllowNull)]
		public byte[] File { get; set; }


	}

	/// <summary>
	/// Creates a new account, or updates the current instance. An account corresponds to a Trader V1 business partner.
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertAccountCommand
	{
		/// <summary>
		/// The account identifier. If specified, the account will attempt to be updated. If not, a new account will be inserted.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("id", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? Id { get; set; }

		/// <summary>
		/// Is individual
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("isIndividual", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool IsIndividual { get; set; }

		/// <summary>
		/// If 'isIndividual' is false.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("companyName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string CompanyName { get; set; }

		/// <summary>
		/// If 'isIndividual' is true.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("firstName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string FirstName { get; set; }

		/// <summary>
		/// If 'isIndividual' is true.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("lastName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string LastName { get; set; }

		/// <summary>
		/// Country id the account belongs to. This is a reference to existing country id.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("countryId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? CountryId { get; set; }

		/// <summary>
		/// Postal code of the account.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("postalCode", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string PostalCode { get; set; }

		/// <summary>
		/// City of the account.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("city", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string City { get; set; }

		/// <summary>
		/// Street of the account.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("street", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Street { get; set; }

		/// <summary>
		/// House number.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("houseNumber", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string HouseNumber { get; set; }

		/// <summary>
		/// Email address.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("email", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Email { get; set; }

		/// <summary>
		/// A Phone.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("phone", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Phone { get; set; }

		/// <summary>
		/// Website.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("website", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Website { get; set; }

		/// <summary>
		/// Address Line 1 is the primary line of address information.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("addressLine1", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string AddressLine1 { get; set; }

		/// <summary>
		/// Is a secondary line of address information that can be used to specify additional information.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("addressLine2", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string AddressLine2 { get; set; }

		/// <summary>
		/// The culture-specific language id.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("languageId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? LanguageId { get; set; }

		/// <summary>
		/// Status of an account regarding customer.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("customerStatusId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? CustomerStatusId { get; set; }

		/// <summary>
		/// Register number of a company.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("commercialRegisterNumber", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string CommercialRegisterNumber { get; set; }

		/// <summary>
		/// Default currency of sale documents to be created.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("salesCurrencyId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? SalesCurrencyId { get; set; }

		/// <summary>
		/// Taxation rule.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("salesTaxcodeId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? SalesTaxcodeId { get; set; }

		/// <summary>
		/// Financial account to be used in sale documents by default.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("salesFinancialAccountId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? SalesFinancialAccountId { get; set; }

		/// <summary>
		/// Bank account to be used in sale documents by default.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("salesBankAccountId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? SalesBankAccountId { get; set; }

		/// <summary>
		/// Payment condition to be used in documents by default.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("salesPaymentConditionId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? SalesPaymentConditionId { get; set; }

		/// <summary>
		/// The sales shipping id to be used in documents by default.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("salesShippingId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? SalesShippingId { get; set; }

		/// <summary>
		/// The sales delivery account id.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("salesDeliveryAccountId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? SalesDeliveryAccountId { get; set; }

		/// <summary>
		/// The sales invoice account id.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("salesInvoiceAccountId", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? SalesInvoiceAccountId { get; set; }


	}

	/// <summary>
	/// Creates a new account contact, or updates the current instance
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertAccountContactCommand
	{
		/// <summary>
		/// The account contact identifier. If specified, the account contact will attempt to be updated. If not, a new account contact will be inserted.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("id", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? Id { get; set; }

		/// <summary>
		/// The business partner identifier.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("accountId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int AccountId { get; set; }

		/// <summary>
		/// The first name of the account contact.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("firstName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string FirstName { get; set; }

		/// <summary>
		/// The last name of the account contact.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("lastName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string LastName { get; set; }

		/// <summary>
		/// The email of the account contact.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("email", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Email { get; set; }

		/// <summary>
		/// The phone of the account contact.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("phone", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Phone { get; set; }


	}

	/// <summary>
	/// Creates a new answer, or updates the current instance.
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertAnswerCommand
	{
		/// <summary>
		/// The answer identifier. If specified, the answer will attempt to be updated. If not, a new answer will be inserted.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("id", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? Id { get; set; }

		/// <summary>
		/// The question identifier.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("questionId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int QuestionId { get; set; }

		/// <summary>
		/// The answer
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("remarks", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Remarks { get; set; }


	}

	/// <summary>
	/// Creates a new backoffice user, or updates the current instance.
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertBackofficeUserCommand
	{
		/// <summary>
		/// The backoffice user identifier. If specified, the backoffice user will attempt to be updated. If not, a new backoffice user will be inserted.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("id", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? Id { get; set; }

		/// <summary>
		/// The user login.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("login", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Login { get; set; }

		/// <summary>
		/// The user's firstname.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("firstName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string FirstName { get; set; }

		/// <summary>
		/// The user's lastname.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("lastName", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string LastName { get; set; }

		/// <summary>
		/// Email.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("email", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Email { get; set; }

		/// <summary>
		/// Indicates if the user is active and can log into the system
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("active", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool Active { get; set; }

		/// <summary>
		/// Indicates if the password has no expiration date
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("passwordNeverExpires", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public bool PasswordNeverExpires { get; set; }


	}

	/// <summary>
	/// Creates a new bank account, or updates the current instance. Represents a sub account of a hierarchy of financial accounts (parent / child) tree structure.
	/// </summary>
	/// <remarks>
	/// It is possible to refer bank account to an existing financial account. A set of attributes of a financial account is used to provide additional information of a Bank account.
	/// </remarks>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertBankAccountCommand
	{
		/// <summary>
		/// The bank account identifier. If specified, the bank account will attempt to be updated. If not, a new bank account will be inserted.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("id", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? Id { get; set; }

		/// <summary>
		/// The code.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("code", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Code { get; set; }

		/// <summary>
		/// The name.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("name", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Name { get; set; }

		/// <summary>
		/// The number.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("number", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Number { get; set; }

		/// <summary>
		/// The iban.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("iban", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Iban { get; set; }

		/// <summary>
		/// The qr iban.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("qrIban", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string QrIban { get; set; }

		/// <summary>
		/// The BIC.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("bankIdentifierCode", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string BankIdentifierCode { get; set; }

		/// <summary>
		/// Financial account identifier.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("financialAccountId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int FinancialAccountId { get; set; }


	}

	/// <summary>
	/// Creates a new currency, or updates the current instance. Money of a country.
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertCurrencyCommand
	{
		/// <summary>
		/// The currency identifier. If specified, the currency will attempt to be updated. If not, a new currency will be inserted.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("id", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? Id { get; set; }

		/// <summary>
		/// The static code.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("code", Required = global::Newtonsoft.Json.Required.AllowNull)]
		public string Code { get; set; }

		/// <summary>
		/// Currency exchange rate in relation to the main currency (currency with exchange rate 1). This value determins how much the currency is more valuable than main currency (negative for less valuable).
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("exchangeBasis", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public double ExchangeBasis { get; set; }

		/// <summary>
		/// Specifies the precision of rounding digits. Should not exceed 10.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("rounding", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int Rounding { get; set; }

		/// <summary>
		/// The static name.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("name", Required = global::Newtonsoft.Json.Required.Always)]
		[global::System.ComponentModel.DataAnnotations.Required]
		public LocalizedTextDto Name { get; set; } = new LocalizedTextDto();


	}

	/// <summary>
	/// Creates a new discount line, or updates the current instance.
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "14.2.0.0 (NJsonSchema v11.1.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class UpsertDiscountLineCommand
	{
		/// <summary>
		/// The discount line identifier. If specified, the discount line will attempt to be updated. If not, a new discount line will be inserted.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("id", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int? Id { get; set; }

		/// <summary>
		/// The sales document identifier.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("salesDocumentId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int SalesDocumentId { get; set; }

		/// <summary>
		/// The financial account identifier.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("financialAccountId", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public int FinancialAccountId { get; set; }

		/// <summary>
		/// The discount line amount.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("amountDiscount", Required = global::Newtonsoft.Json.Required.DisallowNull, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public double AmountDiscount { get; set; }

		/// <summary>
		/// The discount text.
		/// </summary>
		[global::Newtonsoft.Json.JsonProperty("text", Required = global::Newtonsoft.Json.Required.Default, NullValueHandling = global::Newtonsoft.Json.NullValueHandling.Ignore)]
		public string Text { get; set; }


	}

}

#pragma warning restore 108
#pragma warning restore 114
#pragma warning restore 472
#pragma warning restore 618
