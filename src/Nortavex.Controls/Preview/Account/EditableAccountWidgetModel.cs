/*
 * Holds the editable values of one account together with the selected item and a change flag.
 * Clone copies every property member by member into a new instance. Equals compares the account
 * fields but leaves out SelectedItem and HasChanged, and GetHashCode sums the hashes of exactly
 * those compared fields, so equal instances hash alike. A property added here must be added to all
 * three methods, or clones lose it and comparisons ignore it.
 */
namespace Nortavex.Controls.Preview.Account
{
	using Nortavex.ObjectModel;

	using ItemInfo = Nortavex.Controls.SelectionItem.SelectableItemInfo;

	/// <summary>
	/// Datentransferobjekt für EditableAccountWidget.
	/// </summary>
	public class EditableAccountWidgetModel : System.ICloneable
	{
		/// <summary>
		/// Clone copies SelectedItem, but Equals and GetHashCode leave it out, so models for two
		/// different items with the same field values compare equal.
		/// </summary>
		public ItemUniqueId SelectedItem { set; get; }

		public string Number { set; get; }

		public string CompanyName { set; get; }

		public string AddressLine1 { set; get; }

		public string AddressLine2 { set; get; }

		public string Street { set; get; }

		public string POBox { set; get; }

		public string Zip { set; get; }

		public string City { set; get; }

		public long CountryId { set; get; }

		public decimal? GeoLatitude { set; get; }

		public decimal? GeoLongitude { set; get; }

		public string PhoneNumber { set; get; }

		public string FaxNumber { set; get; }

		public string Email { set; get; }

		public string Website { set; get; }

		public long CustomerStatusId { set; get; }

		public long SupplierStatusId { set; get; }

		public string PhoneNumber2 { set; get; }

		public string PhoneNumber3 { set; get; }

		public string PhoneNumber4 { set; get; }

		public string Email2 { set; get; }

		public string Email3 { set; get; }

		public string Email4 { set; get; }

		public long LanguageId { set; get; }

		/// <summary>
		/// The personnel and parent account references are nullable SelectableItemInfo values, so a
		/// missing reference is a nullable without a value, and assigning one copies the struct.
		/// </summary>
		public ItemInfo? SalesPersonnel { set; get; }

		public ItemInfo? SupportPersonnel { set; get; }

		public ItemInfo? PurchasePersonnel { set; get; }

		public ItemInfo? PurchaseSupportPersonnel { set; get; }

		public ItemInfo? ParentAccount { set; get; }

		public long TerritoryId { set; get; }

		public long TypeId { set; get; }

		public long SalesDiscountGroupId { set; get; }

		public long FirstContactId { set; get; }

		public string Remarks { set; get; }

		/// <summary>
		/// Clone carries HasChanged over, but Equals and GetHashCode ignore it.
		/// </summary>
		public bool HasChanged { set; get; }

		/// <summary>
		/// The copy is member-wise: strings are immutable and the item infos are value types, while
		/// SelectedItem is assigned as is.
		/// </summary>
		public object Clone()
		{
			return new EditableAccountWidgetModel() {
				SelectedItem = this.SelectedItem,
				Number = this.Number,
				CompanyName = this.CompanyName,
				AddressLine1 = this.AddressLine1,
				AddressLine2 = this.AddressLine2,
				Street = this.Street,
				POBox = this.POBox,
				Zip = this.Zip,
				City = this.City,
				CountryId = this.CountryId,
				GeoLatitude = this.GeoLatitude,
				GeoLongitude = this.GeoLongitude,
				PhoneNumber = this.PhoneNumber,
				FaxNumber = this.FaxNumber,
				Email = this.Email,
				Website = this.Website,
				CustomerStatusId = this.CustomerStatusId,
				SupplierStatusId = this.SupplierStatusId,
				PhoneNumber2 = this.PhoneNumber2,
				PhoneNumber3 = this.PhoneNumber3,
				PhoneNumber4 = this.PhoneNumber4,
				Email2 = this.Email2,
				Email3 = this.Email3,
				Email4 = this.Email4,
				LanguageId = this.LanguageId,
				SalesPersonnel = this.SalesPersonnel,
				SupportPersonnel = this.SupportPersonnel,
				PurchasePersonnel = this.PurchasePersonnel,
				PurchaseSupportPersonnel = this.PurchaseSupportPersonnel,
				ParentAccount = this.ParentAccount,
				TerritoryId = this.TerritoryId,
				TypeId = this.TypeId,
				SalesDiscountGroupId = this.SalesDiscountGroupId,
				FirstContactId = this.FirstContactId,
				Remarks = this.Remarks,
				HasChanged = this.HasChanged
			};
		}

		public override bool Equals(object obj)
		{
			// Any argument that is not an EditableAccountWidgetModel, including null, yields
			// false.
			var data = obj as EditableAccountWidgetModel;
			if (data != null) {
				// Strings compare ordinally and case-sensitively, so "Berlin" and "berlin" differ,
				// and null differs from an empty string. The nullable coordinates use lifted
				// equality: two nulls are equal, null against 1.5 is not, and 1.5 equals 1.50.
				// Nullable.Equals on the item infos does not throw when there is no value, and it
				// returns true only if both sides have none.
				return Number == data.Number && CompanyName == data.CompanyName && AddressLine1 == data.AddressLine1 && AddressLine2 == data.AddressLine2 && Street == data.Street && POBox == data.POBox && Zip == data.Zip && City == data.City && CountryId == data.CountryId && GeoLatitude == data.GeoLatitude && GeoLongitude == data.GeoLongitude && PhoneNumber == data.PhoneNumber && FaxNumber == data.FaxNumber && Email == data.Email && Website == data.Website && CustomerStatusId == data.CustomerStatusId && SupplierStatusId == data.SupplierStatusId && PhoneNumber2 == data.PhoneNumber2 && PhoneNumber3 == data.PhoneNumber3 && PhoneNumber4 == data.PhoneNumber4 && Email2 == data.Email2 && Email3 == data.Email3 && Email4 == data.Email4 && LanguageId == data.LanguageId && SalesPersonnel.Equals(data.SalesPersonnel) && SupportPersonnel.Equals(data.SupportPersonnel) && PurchasePersonnel.Equals(data.PurchasePersonnel) && PurchaseSupportPersonnel.Equals(data.PurchaseSupportPersonnel) && ParentAccount.Equals(data.ParentAccount) && TerritoryId == data.TerritoryId && TypeId == data.TypeId && SalesDiscountGroupId == data.SalesDiscountGroupId && FirstContactId == data.FirstContactId && Remarks == data.Remarks;
			} else {
				return false;
			}
		}

		public override int GetHashCode()
		{
			// Each string adds its hash, or 0 when null, and a nullable without a value adds 0.
			// Because the parts are summed, swapping values between fields (Street "A" with City
			// "B" against Street "B" with City "A") gives the same hash. This is allowed, since
			// only equal instances need equal hashes. In the default unchecked context the sum
			// wraps on overflow.
			return (Number?.GetHashCode() ?? 0) + (CompanyName?.GetHashCode() ?? 0) + (AddressLine1?.GetHashCode() ?? 0) + (AddressLine2?.GetHashCode() ?? 0) + (Street?.GetHashCode() ?? 0) + (POBox?.GetHashCode() ?? 0) + (Zip?.GetHashCode() ?? 0) + (City?.GetHashCode() ?? 0) + CountryId.GetHashCode() + GeoLatitude.GetHashCode() + GeoLongitude.GetHashCode() + (PhoneNumber?.GetHashCode() ?? 0) + (FaxNumber?.GetHashCode() ?? 0) + (Email?.GetHashCode() ?? 0) + (Website?.GetHashCode() ?? 0) + CustomerStatusId.GetHashCode() + SupplierStatusId.GetHashCode() + (PhoneNumber2?.GetHashCode() ?? 0) + (PhoneNumber3?.GetHashCode() ?? 0) + (PhoneNumber4?.GetHashCode() ?? 0) + (Email2?.GetHashCode() ?? 0) + (Email3?.GetHashCode() ?? 0) + (Email4?.GetHashCode() ?? 0) + LanguageId.GetHashCode() + SalesPersonnel.GetHashCode() + SupportPersonnel.GetHashCode() + PurchasePersonnel.GetHashCode() + PurchaseSupportPersonnel.GetHashCode() + ParentAccount.GetHashCode() + TerritoryId.GetHashCode() + TypeId.GetHashCode() + SalesDiscountGroupId.GetHashCode() + FirstContactId.GetHashCode() + (Remarks?.GetHashCode() ?? 0);
		}
	}
}
