/*
 * Bundles what the editable account widget is given besides the account data: a background color,
 * one label text per account field, caption infos for the action buttons and a controller
 * reference. Every member is a plain auto-property with no logic, so each value comes from whoever
 * fills the object. Any member left unset stays null, or Color.Empty for BackColor.
 */
namespace Nortavex.Controls.Preview.Account
{
	using System.Drawing;

	/// <summary>
	/// Datentransferobjekt für die/das EditableAccountWidget.
	/// </summary>
	public class EditableAccountWidgetInfo
	{
		#region Eigenschaften

		public Color BackColor { set; get; }

		#region Captions

		/// <summary>
		/// Label texts pair by name with the properties of EditableAccountWidgetModel, for example
		/// CountryCaption with CountryId and LatitudeCaption with GeoLatitude.
		/// </summary>
		public string NumberCaption { set; get; }

		public string CompanyNameCaption { set; get; }

		public string AddressLine1Caption { set; get; }

		public string AddressLine2Caption { set; get; }

		public string StreetCaption { set; get; }

		public string POBoxCaption { set; get; }

		/// <summary>
		/// A combined zip-and-city caption is held alongside the separate ZipCaption and
		/// CityCaption below, so each of the three has to be filled on its own.
		/// </summary>
		public string ZipCityCaption { set; get; }

		public string ZipCaption { set; get; }

		public string CityCaption { set; get; }

		public string CountryCaption { set; get; }

		public string LatitudeCaption { set; get; }

		public string LongitudeCaption { set; get; }

		public string PhoneNumberCaption { set; get; }

		public string FaxNumberCaption { set; get; }

		public string EmailCaption { set; get; }

		public string WebsiteCaption { set; get; }

		public string CustomerStatusCaption { set; get; }

		public string SupplierStatusCaption { set; get; }

		public string AdditionalCommunicationCaption { set; get; }

		public string PhoneNumber2Caption { set; get; }

		public string PhoneNumber3Caption { set; get; }

		public string PhoneNumber4Caption { set; get; }

		public string Email2Caption { set; get; }

		public string Email3Caption { set; get; }

		public string Email4Caption { set; get; }

		public string ClassificationCaption { set; get; }

		public string LanguageCaption { set; get; }

		public string SalesPersonnelCaption { set; get; }

		public string SupportPersonnelCaption { set; get; }

		public string PurchasePersonnelCaption { set; get; }

		public string PurchaseSupportPersonnelCaption { set; get; }

		public string ParentAccountCaption { set; get; }

		public string TerritoryCaption { set; get; }

		public string TypeCaption { set; get; }

		public string SalesDiscountGroupCaption { set; get; }

		public string FirstContactCaption { set; get; }

		public string RemarksCaption { set; get; }

		/// <summary>
		/// Button and action captions are Explorer.CaptionInfo values rather than the plain strings
		/// used for the field labels above.
		/// </summary>
		public Explorer.CaptionInfo SaveButtonCaption { set; get; }

		public Explorer.CaptionInfo OpenSelectedItemCaption { set; get; }

		public Explorer.CaptionInfo MakePhoneCallCaption { set; get; }

		public Explorer.CaptionInfo SendEmailCaption { set; get; }

		public Explorer.CaptionInfo VisitWebSiteCaption { set; get; }

		#endregion

		/// <summary>
		/// Verweis auf das Controller-Interface.
		/// </summary>
		public IEditableAccountWidgetController Controller { set; get; }

		#endregion
	}
}
