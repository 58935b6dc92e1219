/*
 * Applies a bulk percentage change to discount price records. A shared action on PurchasePrice or
 * SalesPrice keeps only the selected records that are currently valid, then shows
 * UpdatePriceWizard, which packs a mode, per-group percentages and a validity range into
 * UpdatePriceParameters. Each record is then either overwritten in place, or cloned into a new
 * dated price whose predecessor's ValidUntil is cut to the day before. Every record is written
 * through its own DBScript transaction. The subclasses decide how the percentages scale the
 * Discount_DiscountNN amounts.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Discounts;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Products;
using BusinessObjects = OblaTec.BW2Browser.BusinessObjects;
using Forms = OblaTec.BW2Browser.Forms;

namespace Nortavex.Business.ERP.Discounts
{
	public abstract class Price : DiscountBase
	{
		
		/// <summary>
		/// Returns without changes when nothing is selected, there is no portal, no selected price
		/// is currently valid, or the wizard is not confirmed with OK. The length check also keeps
		/// an empty IN list out of the SQL.
		/// </summary>
		public static void UpdatePrice(ActionCallerInfo aci, Constants.Info wizardInfo)
		{
			if (aci.RelatedItemIDRange.Length == 0)
			{
				return;
			}

			BusinessItem callerItem = aci.GetCallingBusinessItem();
			if (callerItem?.Portal == null)
			{
				return;
			}

			var validPrices = GetCurrentValidPrices(callerItem.Portal, aci.RelatedItemIDRange);
			
			if (!validPrices.Any())
			{
				return;
			}

			var wizard = (UpdatePriceWizard)callerItem.CreateItem(wizardInfo.Guid);

			if (wizard.ShowDialog() != BusinessItem.BW2DialogResult.OK)
			{
				return;
			}

			UpdatePriceParameters updatePriceParameters = wizard.GetUpdatePriceParameters();
			// When the caller is itself a Price, it is saved and unlocked before the loop reopens
			// records for write.
			if (callerItem is Price)
			{
				callerItem.SaveAndUnlock();
			}

			foreach (long id in validPrices)
			{
				UpdatePrice(callerItem.Portal, id, updatePriceParameters);
			}
		}

		/// <summary>
		/// Opens the record for write, queues its changes and its close into one script with a
		/// begin transaction and commit-on-execute, then runs the script. The finally block closes
		/// the item if it is still open, including when opening or executing throws.
		/// </summary>
		private static void UpdatePrice(Portal portal, long id, UpdatePriceParameters updatePriceParameters)
		{
			Price price = null;
			try
			{
				using (DBScript dbs = portal.CreateDBScript())
				{
					dbs.AddBeginTransaction();
					dbs.AddCommitAllTransactionsOnExecute();
					price = (Price)portal.OpenItem(id, BusinessItem.OpenStyle.OpenForWrite);
					price.UpdatePriceToDbscript(dbs, updatePriceParameters);
					price.CloseToDBScript(dbs);
					dbs.Execute();
				}
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(price);
			}
		}

		private static IEnumerable<long> GetCurrentValidPrices(Portal portal, IEnumerable<long> ids)
		{
			// A record is current when ValidFrom is empty or earlier than now, and ValidUntil is
			// empty or later than exactly one day before now. So a ValidUntil at midnight of today
			// still passes, while one at midnight of yesterday does not, except at the exact
			// midnight moment.
			var sqlString = $@"SELECT Discount_ID 
FROM terpDiscounts 
WHERE (Discount_ValidFrom IS NULL OR Discount_ValidFrom < GETDATE()) AND 
(Discount_ValidUntil IS NULL OR Discount_ValidUntil > DATEADD(DAY, -1, GETDATE()))
AND Discount_ID IN ({string.Join(", ", ids)})";
			var validPricesTable = portal.GetTable(sqlString);
			var validTableIds = validPricesTable.GetTableRows().Select(r => Convert.ToInt64(r["Discount_ID"]));

			// Materialising the IDs keeps the Any check and the later loop from enumerating the
			// table rows twice.
			return validTableIds.ToList();
		}

		private void UpdatePriceToDbscript(DBScript dbs, UpdatePriceParameters updatePriceParameters)
		{
			// Only OverwriteExistingPrices edits the record itself; every other mode creates a new
			// price.
			if (updatePriceParameters.UpdatePriceMode == UpdatePriceMode.OverwriteExistingPrices)
			{
				OverwriteExistingPrice(dbs, updatePriceParameters);
				return;
			}

			CreateNewPrice(dbs, updatePriceParameters);
		}

		private void OverwriteExistingPrice(DBScript dbs, UpdatePriceParameters updatePriceParameters)
		{
			UpdatePrice(updatePriceParameters);
			SaveToDBScript(dbs, false);
		}

		/// <summary>
		/// Clones this record, scales the clone's amounts and gives it the wizard's validity range.
		/// The old record then ends the day before the new one starts, but only if its ValidUntil
		/// is empty or later. For example, with a new ValidFrom of day 10, an old ValidUntil that
		/// is empty or day 20 becomes day 9, and one of day 5 stays. PriceValidFrom must be set in
		/// this mode.
		/// </summary>
		private void CreateNewPrice(DBScript dbs, UpdatePriceParameters updatePriceParameters)
		{
			Price newPrice = null;
			try
			{
				newPrice = (Price)dbs.Portal.CreateItem(BusinessObject.GUID);
				newPrice.CopyFrom(this);
				newPrice.UpdatePrice(updatePriceParameters);
				newPrice.Properties["Discount_ValidFrom"].Value = updatePriceParameters.PriceValidFrom;
				newPrice.Properties["Discount_ValidUntil"].Value = updatePriceParameters.PriceValidUntil;
				// Saves the new price into the same script, so it commits in one transaction with
				// the old record's shortened validity.
				newPrice.SaveAndCloseToDBScript(dbs, false);
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(newPrice);
			}

			DateTime newValidUntil = updatePriceParameters.PriceValidFrom.Value.AddDays(-1);
			DateTime validUntil = Properties["Discount_ValidUntil"].ValueAsDateTime;
			if (validUntil == DateTime.MinValue || validUntil > newValidUntil)
			{
				Properties["Discount_ValidUntil"].Value = newValidUntil;
			}

			SaveToDBScript(dbs, false);
		}

		/// <summary>
		/// Subclasses scale their amount properties in memory; the caller writes them to the
		/// script.
		/// </summary>
		protected abstract void UpdatePrice(UpdatePriceParameters updatePriceParameters);
	}

	public class PurchasePrice : Price
	{
		[CallableAction(CallableActionMode.SharedAction)]
		public static void UpdatePurchasePrice(ActionCallerInfo aci)
		{
			UpdatePrice(aci, Constants.Products.Objects.UpdatePurchasePricesWizard);
		}

		/// <summary>
		/// Only Discount01 changes, scaled by the group-one percentage and then rounded as a
		/// purchase amount. For example, 200 at 5 percent gives 210, and -100 percent gives 0.
		/// </summary>
		protected override void UpdatePrice(UpdatePriceParameters updatePriceParameters)
		{
			long currencyID = Properties["Discount_Currency_ID"].ValueAsInt64;
			var currencyCalculator = ContainerFactory.GetItem<ICurrencyCalculator>();

			decimal percent = updatePriceParameters.PriceUpdatePercents[PriceGroupNumber.GroupOne];
			decimal discount01 = Properties["Discount_Discount01"].ValueAsDecimal;
			Properties["Discount_Discount01"].Value =
				currencyCalculator.RoundPurchaseAmount(
					discount01 * (100m + percent) / 100m,
					currencyID).Value;
		}
	}

	public class SalesPrice : Price
	{
		[CallableAction(CallableActionMode.SharedAction)]
		public static void UpdateSalesPrice(ActionCallerInfo aci)
		{
			UpdatePrice(aci, Constants.Products.Objects.UpdateSalesPricesWizard);
		}

		protected override void UpdatePrice(UpdatePriceParameters updatePriceParameters)
		{
			long currencyID = Properties["Discount_Currency_ID"].ValueAsInt64;
			var currencyCalculator = ContainerFactory.GetItem<ICurrencyCalculator>();

			// Synchronization stays on only while the wizard's percentages are all equal; once it
			// is cleared here, the per-group branch below runs.
			if(Properties["Discount_SynchronizeDiscounts"].ValueAsBoolean 
				&& !updatePriceParameters.SynchronizePriceUpdatePercents)
			{
				Properties["Discount_SynchronizeDiscounts"].Value = false;
			}

			// In synchronized mode only Discount01 is scaled, using the group-one percentage.
			if (Properties["Discount_SynchronizeDiscounts"].ValueAsBoolean)
			{
				decimal percent = updatePriceParameters.PriceUpdatePercents[PriceGroupNumber.GroupOne];
				decimal discount01 = Properties["Discount_Discount01"].ValueAsDecimal;
				Properties["Discount_Discount01"].Value =
					currencyCalculator.RoundSalesAmount(
						discount01 * (100m + percent) / 100m,
						currencyID).Value;
			}
			else
			{
				// The property name comes from the enum's integer value, so a group with value 3
				// maps to Discount_Discount03. Groups with no entry or a zero percentage are left
				// untouched.
				foreach (PriceGroupNumber priceGroupNumber in Enum.GetValues(typeof(PriceGroupNumber)))
				{
					if (!updatePriceParameters.PriceUpdatePercents.ContainsKey(priceGroupNumber))
					{
						continue;
					}

					decimal percent = updatePriceParameters.PriceUpdatePercents[priceGroupNumber];

					if (!percent.Equals(decimal.Zero))
					{
						decimal discount = Properties[$"Discount_Discount0{(int)priceGroupNumber}"].ValueAsDecimal;
						Properties[$"Discount_Discount0{(int)priceGroupNumber}"].Value =
							currencyCalculator.RoundSalesAmount(
								discount * (100m + percent) / 100m,
								currencyID).Value;
					}
				}
			}
		}
	}

	public class UpdatePriceParameters
	{
		/// <summary>
		/// The property setter below guards this field, so it is non-null and non-empty after
		/// construction.
		/// </summary>
		private IDictionary<PriceGroupNumber, decimal> priceUpdatePercents;

		public UpdatePriceMode UpdatePriceMode { get; private set; }
		public IDictionary<PriceGroupNumber, decimal> PriceUpdatePercents
		{
			get
			{
				return priceUpdatePercents;
			}
			private set
			{
				// A null or empty dictionary makes the constructor throw ArgumentException.
				if (value == null || !value.Keys.Any())
				{
					throw new ArgumentException("PriceUpdatePercents");
				}
				priceUpdatePercents = value;
			}
		}
		/// <summary>
		/// True when every group has the same percentage. For example, 5 in all groups gives true,
		/// while 5 and 0 give false.
		/// </summary>
		public bool SynchronizePriceUpdatePercents => priceUpdatePercents.Values.Distinct().Count() == 1;
		public DateTime? PriceValidFrom { get; private set; }
		public DateTime? PriceValidUntil { get; private set; }

		public UpdatePriceParameters(UpdatePriceMode updatePriceMode, IDictionary<PriceGroupNumber, decimal> priceUpdatePercents,
			DateTime? priceValidFrom, DateTime? priceValidTo)
		{
			UpdatePriceMode = updatePriceMode;
			PriceUpdatePercents = priceUpdatePercents;
			PriceValidFrom = priceValidFrom;
			PriceValidUntil = priceValidTo;
		}

	}

	public class UpdatePriceWizard : BusinessSuiteBase
	{

		public UpdatePriceParameters GetUpdatePriceParameters()
		{
			// Reads a percentage for every PriceGroupNumber member, so the resulting dictionary is
			// never empty.
			var updatePriceMode = (UpdatePriceMode)Properties["Runtime_UpdatePriceWizard_Mode"].ValueAsInt32;
			var priceUpdatePercents = new Dictionary<PriceGroupNumber, decimal>();
			foreach (PriceGroupNumber priceGroupNumber in Enum.GetValues(typeof(PriceGroupNumber)))
			{
				decimal discountValue = Properties[$"Runtime_Discount_Discount0{(int)priceGroupNumber}"].ValueAsDecimal;
				priceUpdatePercents.Add(priceGroupNumber, discountValue);
			}
			
			DateTime? validFrom = null;
			DateTime? validTo = null;

			// Dates are read only for CreateNewPrices, with the time part removed. An empty
			// ValidUntil reads as MinValue and becomes null, meaning open-ended. Overwrite mode
			// passes both dates as null.
			if (updatePriceMode == UpdatePriceMode.CreateNewPrices)
			{
				validFrom = Properties["Runtime_Discount_ValidFrom"].ValueAsDateTime.Date;
				validTo = Properties["Runtime_Discount_ValidUntil"].ValueAsDateTime.Date;
				
				if(validTo == DateTime.MinValue)
				{
					validTo = null;
				}
			}

			return new UpdatePriceParameters(updatePriceMode, priceUpdatePercents, validFrom, validTo);
		}

		protected override void OnCreate()
		{
			base.OnCreate();
			Properties.Add("Runtime_Discount_SynchronizeDiscounts",
				BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true,
				PropertyInfo.ContentType.ctNormal, 0);

			// Creates five percentage fields, Runtime_Discount_Discount01 to 05. The -100 minimum
			// keeps the factor (100 + percent) / 100 at zero or above.
			for (int i = 1; i < 6; i++)
			{
				var property = Properties.Add($"Runtime_Discount_Discount0{i}",
					BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, true,
					PropertyInfo.ContentType.ctNormal, 0);
				property.MinValue = (-100).ToString();
			}
			
			var validFromProperty = Properties.Add("Runtime_Discount_ValidFrom", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate, true, PropertyInfo.ContentType.ctNormal, 0);
			Properties.Add("Runtime_Discount_ValidUntil", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate, true, PropertyInfo.ContentType.ctNormal, 0);
			Properties.Add("Runtime_UpdatePriceWizard_Mode", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true,
				PropertyInfo.ContentType.ctNormal, 0).SetListItemsFromEnum(typeof(UpdatePriceMode));

			// ValidFrom defaults to today, the earliest value that AssertValidFromValue accepts.
			validFromProperty.Value = DateTime.Today;
		}

		/// <summary>
		/// Changing the mode updates whether ValidFrom is required and whether the date container
		/// is visible.
		/// </summary>
		protected override void OnPropertyChanged(BusinessObjects.BusinessProperty sender, object OldValue)
		{
			base.OnPropertyChanged(sender, OldValue);
			switch (sender.Name)
			{
				case "Runtime_UpdatePriceWizard_Mode":
					SetMode();
					break;
			}
		}

		/// <summary>
		/// Applies the mode once controls exist, so the initial state matches the default mode.
		/// </summary>
		protected override void OnLayoutComplete()
		{
			base.OnLayoutComplete();
			SetMode();
		}

		/// <summary>
		/// On btnOk, the first property with missing data throws, and then the date rules are
		/// checked. Any BW2DataException raised here goes to OnDataException and DialogResult stays
		/// unset. Clicks on other controls change nothing.
		/// </summary>
		protected override void OnControlEvent(Forms.Control sender, Forms.ControlEventArg e)
		{
			base.OnControlEvent(sender, e);
			if (e.Name == "Click")
			{
				if (sender.Name == "btnOk")
				{
					try
					{
						foreach (System.Collections.DictionaryEntry entry in Properties)
						{
							BusinessObjects.BusinessProperty businessProperty = (BusinessObjects.BusinessProperty)entry.Value;

							if (businessProperty.IsDataMissing)
							{
								Forms.Control controlToFocus = businessProperty.FindControl();
								throw new BusinessObjects.BW2DataMissingException(businessProperty, controlToFocus);
							}
						}

						AssertValidFromValue();

						DialogResult = BusinessObjects.BusinessItem.BW2DialogResult.OK;
					}
					catch (BusinessObjects.BW2DataException ex)
					{
						OnDataException(ex);
					}
				}
				else if (sender.Name == "btnCancel")
				{
					DialogResult = BusinessObjects.BusinessItem.BW2DialogResult.Cancel;
				}
			}
		}

		/// <summary>
		/// Skipped in overwrite mode. Otherwise ValidFrom before today is rejected with a formatted
		/// message, and ValidUntil must be strictly after ValidFrom when both are set, so the same
		/// day for both is rejected.
		/// </summary>
		private void AssertValidFromValue()
		{
			UpdatePriceMode updatePriceMode = (UpdatePriceMode)Properties["Runtime_UpdatePriceWizard_Mode"].ValueAsInt32;
			if (updatePriceMode == UpdatePriceMode.OverwriteExistingPrices)
			{
				return;
			}

			var validFromProperty = Properties["Runtime_Discount_ValidFrom"];
			var validUntilProperty = Properties["Runtime_Discount_ValidUntil"];
			if (validFromProperty.ValueAsDateTime < DateTime.Today)
			{
				string message = string.Format(GetCaptionByKey("InputMinValidationErrorMessage"), DateTime.Today.ToString("d"));
				this[validFromProperty] = message;
				throw new BusinessObjects.BW2InvalidDataException(validFromProperty, validFromProperty.FindControl(), null, message);
			}

			DateTime? validTo = validUntilProperty.ValueAsNullableDateTime;
			DateTime? validFrom = validFromProperty.ValueAsNullableDateTime;

			if (validFrom.HasValue && validTo.HasValue && (validFrom >= validTo))
			{
				throw new BusinessObjects.BW2InvalidDataException(validUntilProperty, validUntilProperty.FindControl(), null, GetCaptionByKey("InputInvalidDateErrorMessage"));
			}
		}

		/// <summary>
		/// ValidFrom is required only in CreateNewPrices mode. The container is toggled only in
		/// interactive sessions where the host provides ValidDatesContainer.
		/// </summary>
		private void SetMode()
		{
			UpdatePriceMode mode = (UpdatePriceMode)Properties["Runtime_UpdatePriceWizard_Mode"].ValueAsInt32;

			Properties["Runtime_Discount_ValidFrom"].RequiresValue = mode == UpdatePriceMode.CreateNewPrices;

			if (Application.Interactive && Host != null && Host.get_Container("ValidDatesContainer") != null)
			{
				Host.get_Container("ValidDatesContainer").Visible = mode == UpdatePriceMode.CreateNewPrices;
			}
		}
	}


}
