/*
 * Manages a rental note: a sales document that copies its settings from a rental object, carries a
 * status pair (edit status, rental status), and keeps its product lines in step with a
 * per-rent-type invoicing strategy. Edits pass through OnPropertyChanged into
 * SetRentalObjectRelatedProperties, SetReadOnly and UpdateEstimatedQuantity. On save, OnBeforeSave
 * checks dates, quantities and the status pair against AllowedStatusTransitions. OnSaveInternal
 * then adds pause changes, recalculated item lines and rent start or finish events to the same DB
 * script. Starting, finishing and undoing a rent save this note first, then commit the rental
 * object, its state record and a reopened copy of the note together in one transactional script.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using OblaTec.BusinessSuite.Cases;
using OblaTec.BusinessSuite.Documents;
using OblaTec.BusinessSuite.Products;
using OblaTec.BusinessSuite.Sales.Documents;
using OblaTec.BusinessSuite.Sales.Documents.Items;
using DocumentBase = OblaTec.BusinessSuite.Sales.Documents.DocumentBase;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business;
using static Nortavex.Business.Constants.CustomerServices;
using static Nortavex.Business.Constants.Sales;
using Nortavex.Business.CustomerServices.Rental;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Utils;

namespace Nortavex.Business.Sales.Rental
{
	public class RentalNote : DocumentBase
	{
		/// <summary>
		/// Set only by UpdateRentalPause. While it is non-null, IsItemUpdateRequired is true,
		/// OnSaveInternal writes it to the save script, and LoadRentalPauseIntervals puts its
		/// interval in place of the stored pause with the same id.
		/// </summary>
		protected IRentalNotePauseUpdater rentalNotePauseUpdater;
		/// <summary>
		/// Created in OnLayoutComplete. Before layout it is null, so OnControlEvent's
		/// null-conditional call falls through to false and the event goes straight to the base
		/// handler.
		/// </summary>
		protected IRentalNotePauseController rentalNotePauseController;

		protected virtual bool IsItemUpdateRequired
		{
			get
			{
				// Item lines are recalculated on save only when a property that feeds the
				// invoicing strategy changed since load, or when a pause edit is pending. For
				// example, changing only the subject leaves the lines untouched.
				return UpdateItemsOnChangePropertyNames.Any(x => Properties[x].HasChanged) || rentalNotePauseUpdater != null;
			}
		}

		/// <summary>
		/// Lists the properties locked by the current rental status. SetReadOnly uses it to lock
		/// controls, and OnBeforeSave uses it to reject changes. Rent finished locks every mirrored
		/// rental object property plus both status lists; in rent locks the mirrored properties
		/// plus the rented list; any other status locks nothing. Union drops duplicate names.
		/// </summary>
		protected virtual IEnumerable<string> GetReadOnlyByRentStatusPropertyNames()
		{
			if(RentalStatusId == Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id)
			{
				return RentalObjectToRentalNoteProperties.Select(x => x.Item2).Union(ReadOnlyInStatusRentedPropertyNames).Union(ReadOnlyInStatusRentFinishedPropertyNames);
			}
			if(RentalStatusId == Nortavex.Business.Constants.Sales.Dimensions.RentalStatusInRent.Id)
			{
				return RentalObjectToRentalNoteProperties.Select(x => x.Item2).Union(ReadOnlyInStatusRentedPropertyNames);
			}
			return Array.Empty<string>();
		}

		/// <summary>
		/// Planned rent period, used for invoicing. RentOutDate and RentInDate below hold the
		/// actual handover times.
		/// </summary>
		public DateTime RentStartDate
		{
			get
			{
				return Properties["RentalDocument_DateStart"].ValueAsDateTime;
			}
		}

		public DateTime RentEndDate
		{
			get
			{
				return Properties["RentalDocument_DateEnd"].ValueAsDateTime;
			}
		}

		/// <summary>
		/// Built from the planned start and end dates, whereas RentalInterval uses the actual out
		/// and in dates. The invoicing strategies price only this interval.
		/// </summary>
		public DateTimeInterval InvoicingInterval
		{
			get
			{
				return new DateTimeInterval(RentStartDate, RentEndDate);
			}
		}

		/// <summary>
		/// Rejects an open interval. When the rent type requires date-only values, both ends are
		/// cut to midnight so that the date-only check in OnBeforeSave passes; for example, 10:30
		/// becomes 00:00 of the same day.
		/// </summary>
		public void SetRentDates(DateTimeInterval interval)
		{
			if(interval.IsOpen)
				throw new ArgumentException("Rent interval should be closed");

			var start = interval.Start;
			var end = interval.End;

			if(RentDatesAsDateOnly)
			{
				start = start.Date;
				end = end.Date;
			}

			Properties["RentalDocument_DateStart"].Value = start;
			Properties["RentalDocument_DateEnd"].Value = end;
		}

		/// <summary>
		/// Each end is checked only if it actually differs from the stored value. The out date may
		/// change only while the note is not rented, and the in date only until the rent is
		/// finished. Passing the current values succeeds in any status.
		/// </summary>
		public void SetRentInOutDates(DateTimeInterval interval)
		{
			if(interval.IsOpen)
				throw new ArgumentException("Rent interval should be closed");

			if(RentOutDate != interval.Start)
			{
				if(RentalStatusId != Nortavex.Business.Constants.Sales.Dimensions.RentalStatusNotRented.Id)
					throw new LocalizableException("RentalNote.PropertyChangeRestriction");

				Properties["RentalDocument_DateOut"].Value = interval.Start;
			}

			if(RentInDate != interval.End)
			{
				if(RentalStatusId == Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id)
					throw new LocalizableException("RentalNote.PropertyChangeRestriction");

				Properties["RentalDocument_DateIn"].Value = interval.End;
			}
		}

		public DateTime RentInDate
		{
			get
			{
				return Properties["RentalDocument_DateIn"].ValueAsDateTime;
			}
			private set
			{
				Properties["RentalDocument_DateIn"].ManagedValue = value;
			}
		}

		public DateTime RentOutDate
		{
			get
			{
				return Properties["RentalDocument_DateOut"].ValueAsDateTime;
			}
			private set
			{
				Properties["RentalDocument_DateOut"].ManagedValue = value;
			}
		}

		public DateTimeInterval RentalInterval
		{
			get
			{
				return new DateTimeInterval(RentOutDate, RentInDate);
			}
		}

		/// <summary>
		/// True when either actual date changed since load. OnBeforeSave then asks the interval
		/// validator to check the new interval against other notes of the same rental object.
		/// </summary>
		public bool RentIntervalChanged
		{
			get
			{
				return Properties["RentalDocument_DateIn"].HasChanged || Properties["RentalDocument_DateOut"].HasChanged;
			}
		}

		public long RentalObjectId
		{
			get
			{
				return Properties["RentalDocument_RentalObject_ID"].ValueAsInt64;
			}
			set
			{
				Properties["RentalDocument_RentalObject_ID"].Value = value;
			}
		}

		public long RentTypeId
		{
			get
			{
				return Properties["RentalDocument_RentType_Dimension_ID"].ValueAsInt64;
			}
		}

		public long ProductId
		{
			get
			{
				return Properties["RentalDocument_Product_ID"].ValueAsInt64;
			}
		}

		public long ProductVariantId
		{
			get
			{
				return Properties["RentalDocument_ProductVariant_ID"].ValueAsInt64;
			}
		}

		public long TransportProductId
		{
			get
			{
				return Properties["RentalDocument_Transport_Product_ID"].ValueAsInt64;
			}
		}

		public long TransportProductVariantId
		{
			get
			{
				return Properties["RentalDocument_Transport_ProductVariant_ID"].ValueAsInt64;
			}
		}

		public long TransportFlatRateProductId
		{
			get
			{
				return Properties["RentalDocument_TransportFlatRate_Product_ID"].ValueAsInt64;
			}
		}

		public long TransportFlatRateProductVariantId
		{
			get
			{
				return Properties["RentalDocument_TransportFlatRate_ProductVariant_ID"].ValueAsInt64;
			}
		}

		public long FuelProductId
		{
			get
			{
				return Properties["RentalDocument_Fuel_Product_ID"].ValueAsInt64;
			}
		}

		public long FuelProductVariantId
		{
			get
			{
				return Properties["RentalDocument_Fuel_ProductVariant_ID"].ValueAsInt64;
			}
		}

		public long ProvisionProductId
		{
			get
			{
				return Properties["RentalDocument_Provision_Product_ID"].ValueAsInt64;
			}
		}

		public long ProvisionProductVariantId
		{
			get
			{
				return Properties["RentalDocument_Provision_ProductVariant_ID"].ValueAsInt64;
			}
		}

		public decimal ProvisionFee
		{
			get
			{
				return Properties["RentalDocument_ProvisionFee"].ValueAsDecimal;
			}
		}

		public decimal TransportToLocationQuantity
		{
			get
			{
				return Properties["RentalDocument_TransportToLocationQuantity"].ValueAsDecimal;
			}
		}

		public decimal TransportFromLocationQuantity
		{
			get
			{
				return Properties["RentalDocument_TransportFromLocationQuantity"].ValueAsDecimal;
			}
		}

		public decimal TransportToLocationFlatRate
		{
			get
			{
				return Properties["RentalDocument_TransportToLocationFlatRate"].ValueAsDecimal;
			}
		}

		public decimal TransportFromLocationFlatRate
		{
			get
			{
				return Properties["RentalDocument_TransportFromLocationFlatRate"].ValueAsDecimal;
			}
		}

		public decimal FuelRefillQuantity
		{
			get
			{
				return Properties["RentalDocument_FuelRefillQuantity"].ValueAsDecimal;
			}
		}

		public decimal InputQuantity
		{
			get
			{
				return Properties["RentalDocument_InputQuantity"].ValueAsDecimal;
			}
		}

		public decimal StartQuantity
		{
			get
			{
				return Properties["RentalDocument_StartQuantity"].ValueAsDecimal;
			}
		}

		public decimal EndQuantity
		{
			get
			{
				return Properties["RentalDocument_EndQuantity"].ValueAsDecimal;
			}
		}

		public decimal MinQuantityPerDay
		{
			get
			{
				return Properties["RentalDocument_MinQuantityPerDay"].ValueAsDecimal;
			}
		}

		/// <summary>
		/// Free text read from the rent type dimension's custom text field. GetInvoicingStrategy
		/// compares it with exact, case-sensitive strategy names, so any other value yields no
		/// strategy.
		/// </summary>
		protected string RentTypeStrategyName
		{
			get
			{
				return Portal.Cache.GetItemText(RentTypeId, "[{Dimension_CustomVarchar01}]");
			}
		}

		/// <summary>
		/// Falls back to None when the cache has no integer for the rent type. The enum cast is
		/// unchecked, so an integer with no matching member passes through unchanged.
		/// </summary>
		protected RentalNoteInputQuantityMode InputQuantityMode
		{
			get
			{
				int res = 0;
				if(Portal.Cache.TryGetItemInt32(RentTypeId, "[{Dimension_CustomInteger01}]", out res))
				{
					return (RentalNoteInputQuantityMode)res;
				}
				else
				{
					return RentalNoteInputQuantityMode.None;
				}
			}
		}

		/// <summary>
		/// When true, rent start and end must have no time part. SetRentDates,
		/// SetRentalObjectRelatedProperties, OnBeforeSave and the time-picker logic all follow this
		/// flag.
		/// </summary>
		public bool RentDatesAsDateOnly
		{
			get
			{
				bool res = false;
				if(Portal.Cache.TryGetItemBoolean(RentTypeId, "[{Dimension_CustomBit01}]", ref res))
				{
					return res;
				}
				else
				{
					return false;
				}
			}
		}

		/// <summary>
		/// The private setter writes ManagedValue. It is assigned by SetDefaultValues and by the
		/// status-change methods on a freshly reopened copy of the note.
		/// </summary>
		public long RentalStatusId
		{
			get
			{
				return Properties["RentalDocument_RentalStatus_Dimension_ID"].ValueAsInt64;
			}
			private set
			{
				Properties["RentalDocument_RentalStatus_Dimension_ID"].ManagedValue = value;
			}
		}

		/// <summary>
		/// A new, unsaved note (ID 0) gets its read-only rules applied as soon as it is created,
		/// before any rental object is chosen.
		/// </summary>
		protected override void OnCreate()
		{
			base.OnCreate();

			if(ID == 0)
			{
				SetReadOnly();
			}
		}

		/// <summary>
		/// Host controls are available only after layout, so the time pickers are disabled here and
		/// again from SetReadOnly. The pause controller is created and initialised with this note
		/// at the same point.
		/// </summary>
		protected override void OnLayoutComplete()
		{
			base.OnLayoutComplete();
			SetRentDatesTimeControlsReadOnly();

			var controller = ContainerFactory.GetItem<IRentalNotePauseController>(null);
			controller.Init(this);
			rentalNotePauseController = controller;
		}

		/// <summary>
		/// When the pause controller consumes the event, the event is marked handled and the
		/// properties, actions and toolbar are refreshed from the note. The base handler still runs
		/// afterwards and sees Handled set to true.
		/// </summary>
		protected override void OnControlEvent(Control sender, ControlEventArg e)
		{
			if(rentalNotePauseController?.HandleControlEvent(sender, e) ?? false)
			{
				e.Handled = true;
				UpdateProperties(false);
				Actions.Reset();
				UpdateToolBar();
			}

			base.OnControlEvent(sender, e);
		}

		/// <summary>
		/// Stores the pending pause edit and sets ForceSave, so the next save runs even with no
		/// other property changed. That save writes the pause and recalculates the item lines. The
		/// estimated quantity is recomputed at once, with the new pause interval included.
		/// </summary>
		public virtual void UpdateRentalPause(IRentalNotePauseUpdater rentalNotePauseUpdater)
		{
			this.rentalNotePauseUpdater = rentalNotePauseUpdater;
			ForceSave = true;
			UpdateEstimatedQuantity();
		}

		protected override void SetAutoNumberFilter()
		{
			base.SetAutoNumberFilter();
			Properties["Runtime_AutoNumberFilter"].ManagedValue = "SalesDocument_Number_RentalNote";
		}

		/// <summary>
		/// Runs after the base handling. Each case keeps dependent properties consistent with the
		/// one that changed.
		/// </summary>
		protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
		{
			base.OnPropertyChanged(sender, OldValue);

			switch(sender.Name)
			{
				case "RentalDocument_DateStart":
					// The actual out date is seeded from the planned start only while it is still
					// empty (DateTime.MinValue), so an out date that is already recorded is never
					// overwritten.
					if(RentOutDate == DateTime.MinValue)
					{
						RentOutDate = RentStartDate;
					}
					UpdateEstimatedQuantity();
					break;

				case "RentalDocument_DateEnd":
					if(RentInDate == DateTime.MinValue)
					{
						// An end date with no time part gives an in date of 23:00 on that same
						// day, so the seeded in date stays inside the last rent day. An end date
						// with a time part is copied as is.
						RentInDate = RentEndDate.IsDateOnly() ? RentEndDate.AddHours(23) : RentEndDate;
					}
					UpdateEstimatedQuantity();
					break;

				case "RentalDocument_RentalObject_ID":
					// The order matters. Copied properties come first because the read-only rules
					// read the transport and fuel variant ids, and the estimate reads the rent
					// type.
					SetRentalObjectRelatedProperties();
					SetReadOnly();
					UpdateEstimatedQuantity();
					break;

				case "SalesDocument_CurrencyRate":
					// Passing null makes SetProvisionFee re-read the rental object's base fee and
					// convert it with the new rate, instead of converting the already converted
					// value.
					SetProvisionFee(null);
					break;

				case "RentalDocument_StartQuantity":
				case "RentalDocument_EndQuantity":
					if(InputQuantityMode == RentalNoteInputQuantityMode.StartEnd)
					{
						// Derived quantity, clamped at zero. For example, start 120 and end 150
						// give 30; end 100 and start 120 give 0.
						Properties["RentalDocument_InputQuantity"].ManagedValue = Math.Max(EndQuantity - StartQuantity, 0);
					}
					break;

				case "RentalDocument_TransportToLocation":
				case "RentalDocument_TransportFromLocation":
				case "RentalDocument_TransportToLocationQuantity":
				case "RentalDocument_TransportToLocationFlatRate":
				case "RentalDocument_TransportFromLocationQuantity":
				case "RentalDocument_TransportFromLocationFlatRate":
					// Any change to a transport flag or cost re-evaluates which of the two
					// mutually exclusive cost fields may be edited.
					SetTranportCostsReadOnly();
					break;
			}
		}

		/// <summary>
		/// Copies the rental object's settings into the note, or clears them when no object is set.
		/// In both cases it then refills the registry-based provision and flat-rate products and
		/// the unit ids.
		/// </summary>
		protected virtual void SetRentalObjectRelatedProperties()
		{
			if(RentalObjectId == 0)
			{
				// Clears every target in the mapping, including derived ones with no source
				// column, then sets the provision fee to zero without a database lookup.
				RentalObjectToRentalNoteProperties.Select(x => x.Item2).ToList().ForEach(x => Properties[x].Value = null);
				SetProvisionFee(0);
			}
			else
			{
				// Only entries with a source column are queried; entries with a null source are
				// filled by the local helpers below.
				var rentalObjectToRentPropertiesWherePropertyNotNull = RentalObjectToRentalNoteProperties.Where(x => x.Item1 != null);

				// Selects the mapped columns plus the provision fee for the one rental object.
				// Only row 0 of the result is read.
				var sql = string.Format(
@"SELECT {0}
, RentalObject_ProvisionFee
FROM terpRentalObjects
WHERE RentalObject_ID = {1}",
					string.Join(",", rentalObjectToRentPropertiesWherePropertyNotNull.Select(x => x.Item1)),
					RentalObjectId);

				Table table = Portal.GetTable(sql);

				rentalObjectToRentPropertiesWherePropertyNotNull.ToList().ForEach(x => Properties[x.Item2].Value = table.GetValue(0, x.Item1));

				SetProvisionFee(table.GetValueAsDecimal(0, "RentalObject_ProvisionFee"));

				// Dates already on the note are cut to midnight if the newly chosen object's rent
				// type requires date-only values.
				if(RentDatesAsDateOnly)
				{
					if(!RentStartDate.IsDateOnly())
					{
						Properties["RentalDocument_DateStart"].Value = RentStartDate.Date;
					}
					if(!RentEndDate.IsDateOnly())
					{
						Properties["RentalDocument_DateEnd"].Value = RentEndDate.Date;
					}
				}
			}

			// Looks up the product's unit in the cache, or stores 0 when no product is set.
			void SetProductUnit(string documentPropertyName, long productId)
			{
				Properties[documentPropertyName].Value = productId != 0 ? Portal.Cache.GetItemID(productId, "[{Product_Unit_ID}]") : 0L;
			}

			// A zero variant id leaves both properties untouched. An id of a real variant object
			// resolves to its parent product. Any other id is stored as both product and variant.
			void SetProductVariant(string productPropertyName, string productVariantPropertyName, long productVariantId)
			{
				if(productVariantId != 0)
				{
					if(Portal.GetItemBOID(productVariantId) == Nortavex.Business.Constants.Products.Objects.Variant.Id)
					{
						Properties[productPropertyName].Value = ProductBase.GetProductVariant_Product_ID(Portal, productVariantId);
						Properties[productVariantPropertyName].Value = productVariantId;
					}
					else
					{
						// A technical product (e.g. hourly rate or per km). The product and the variant are the same object
						Properties[productPropertyName].Value = productVariantId;
						Properties[productVariantPropertyName].Value = productVariantId;
					}
				}
			}

			// These lines run after both branches above. So even after a clear, the provision and
			// flat-rate products are refilled from the registry, and the units are recomputed from
			// the product ids just set or cleared.
			SetProductVariant("RentalDocument_Provision_Product_ID", "RentalDocument_Provision_ProductVariant_ID", Nortavex.Business.Constants.CustomerServices.Registry.RentalProvisionFeeProduct.ValueId);
			SetProductVariant("RentalDocument_TransportFlatRate_Product_ID", "RentalDocument_TransportFlatRate_ProductVariant_ID", Nortavex.Business.Constants.CustomerServices.Registry.RentalTransportFlatRateProduct.ValueId);
			SetProductUnit("RentalDocument_Unit_ID", ProductId);
			SetProductUnit("RentalDocument_Transport_Unit_ID", TransportProductId);
			SetProductUnit("RentalDocument_Fuel_Unit_ID", FuelProductId);
		}

		/// <summary>
		/// A null argument means the base fee is looked up: from the rental object when one is set,
		/// otherwise zero. A negative fee throws. The fee is stored in the document currency.
		/// </summary>
		protected virtual void SetProvisionFee(decimal? rentalObjectProvisionFee)
		{
			if(!rentalObjectProvisionFee.HasValue)
			{
				if(RentalObjectId != 0)
				{
					var sql = string.Format(
@"SELECT RentalObject_ProvisionFee
FROM terpRentalObjects
WHERE RentalObject_ID = {0}",
						RentalObjectId);

					rentalObjectProvisionFee = Portal.GetTable(sql).GetValueAsDecimal(0, "RentalObject_ProvisionFee");
				}
				else
				{
					rentalObjectProvisionFee = 0;
				}
			}

			if(rentalObjectProvisionFee < 0)
			{
				throw new InvalidOperationException(string.Format("Provision fee cannot be negative: {0}", rentalObjectProvisionFee));
			}

			decimal provisionFee = rentalObjectProvisionFee.Value;

			var rate = Properties["SalesDocument_CurrencyRate"].ValueAsDecimal;

			// Conversion from the base currency is skipped for a zero fee or a rate of exactly 1.
			// For example, a fee of 100 at rate 1 is stored as 100.
			if(provisionFee != decimal.Zero && rate != decimal.One)
			{
				var calculator = ContainerFactory.GetItem<ICurrencyCalculator>(null);
				provisionFee = calculator.ChangeUsingRate(provisionFee, calculator.BaseCurrency.Id, CurrencyId, rate);
			}

			Properties["RentalDocument_ProvisionFee"].Value = provisionFee;
		}

		/// <summary>
		/// False when the note has no account. Otherwise it reads the account's flag without
		/// updating the cache; ToRentalNoteItem uses it to give the provision line a full discount.
		/// </summary>
		private bool GetAccountNoProvisionFee()
		{
			if(AccountId == 0)
				return false;

			var sql = string.Format(
@"SELECT Account_Rent_NoProvisionFee
FROM terpAccounts 
WHERE Account_ID = {0}",
				AccountId);

			return Portal.GetTableNoCacheUpdate(sql).GetValueAsBoolean(0, "Account_Rent_NoProvisionFee");
		}

		[CallableAction(CallableActionMode.None)]
		public void SetRentalNoteEditStatusReleased()
		{
			// Release happens only after a successful save, so a failed validation leaves the edit
			// status unchanged.
			if(Save())
			{
				SetEditStatus_Released();
			}
		}

		[CallableAction(CallableActionMode.None)]
		public void StartRent()
		{
			// The actual out time is stamped before SetNextRentalStatus, whose first step is Save,
			// so the timestamp is persisted in that save.
			RentOutDate = DateTime.Now;
			SetNextRentalStatus(Nortavex.Business.Constants.Sales.Dimensions.RentalStatusInRent.Id);
		}

		[CallableAction(CallableActionMode.None)]
		public void FinishRent()
		{
			// Before the in time is stamped, the validator checks that no sub rental notes exist
			// within this note's actual interval for the same rental object.
			ContainerFactory.GetItem<IRentalIntervalValidator>(null).AssertRentalNoteHasNoSubRentalNotes(
				ID,
				RentalObjectId,
				RentalInterval);

			RentInDate = DateTime.Now;
			SetNextRentalStatus(Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id);
		}

		/// <summary>
		/// Reverses a finished rent. The rental object's latest state must be a renting-in state
		/// created by this note. Its status is reverted, that state record is deleted, and the
		/// note's rental status goes back to in rent, all in one transaction.
		/// </summary>
		[CallableAction(CallableActionMode.None)]
		public void UndoFinishRent()
		{
			if(!Save())
				return;

			// Checked after Save, so the status values come from what was just persisted.
			if(EditStatusId != Nortavex.Business.Constants.Sales.Dimensions.EditStatusInProcess.Id ||
				RentalStatusId != Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id)
				throw new InvalidOperationException("Wrong status to undo finish rent");

			var rentalObject = Portal.OpenTypedItem<RentalObject>(RentalObjectId, Nortavex.Business.Constants.CustomerServices.Objects.RentalObject.Id, OpenStyle.OpenForWrite);
			try
			{
				var rentalObjectState = rentalObject.GetLastRentalObjectState() ?? throw new InvalidOperationException("Last rental object state cannot be retrieved");

				// Only the most recent state may be undone, and only if this note created it.
				// Otherwise the user gets a localized message.
				if(rentalObjectState.StateType != RentalObjectStateType.RentingIn || rentalObjectState.RentalNoteId != ID)
					throw new LocalizableException("RentalNoteFinishCannotBeUndone");

				rentalObject.SetStatusOnUndoRentFinish();

				// The status change is made on a separately opened write copy of this note, after
				// Unlock. This instance is refreshed from storage afterwards by UpdateProperties.
				Unlock();

				var rentalNote = Portal.OpenTypedItem<RentalNote>(ID, Nortavex.Business.Constants.CustomerServices.Objects.RentalNote.Id, OpenStyle.OpenForWrite);
				try
				{
					rentalNote.RentalStatusId = Nortavex.Business.Constants.Sales.Dimensions.RentalStatusInRent.Id;

					// The object, the state deletion and the note are committed together, so a
					// failure in any step leaves all three as they were.
					using(var dbs = Portal.CreateTransactionalDBScript())
					{
						rentalObject.SaveAndCloseToDBScript(dbs, false);
						dbs.AddDeleteItemUnchecked(rentalObjectState.UniqueId.Id, rentalObjectState.UniqueId.Boid);

						rentalNote.SaveAndCloseToDBScript(dbs, false);

						dbs.Execute();
					}
				}
				finally
				{
					BusinessItem.CloseItemIfOpen(rentalNote);
				}
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(rentalObject);
			}

			UpdateProperties(false);
			Actions.Reset();
			UpdateToolBar();
		}

		/// <summary>
		/// Moves the note to in rent or rent finished. It saves the note first and silently returns
		/// if that save fails. It then updates the rental object's status, creates the matching
		/// state record and commits object, state and a reopened note copy in one transaction. A
		/// null state means the user cancelled.
		/// </summary>
		protected void SetNextRentalStatus(long nextStatusId)
		{
			if(!Save())
				return;

			var rentalObject = Portal.OpenTypedItem<RentalObject>(RentalObjectId, Nortavex.Business.Constants.CustomerServices.Objects.RentalObject.Id, OpenStyle.OpenForWrite);
			try
			{
				RentalObjectState rentalObjectState;
				if(nextStatusId == Nortavex.Business.Constants.Sales.Dimensions.RentalStatusInRent.Id)
				{
					rentalObject.SetStatusOnRentStart();
					rentalObjectState = rentalObject.CreateRentalObjectStateOnRentStart() ?? throw new BW2CancelledByUserException();
				}
				else if(nextStatusId == Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id)
				{
					rentalObject.SetStatusOnRentFinish();
					rentalObjectState = rentalObject.CreateRentalObjectStateOnRentEnd() ?? throw new BW2CancelledByUserException();
				}
				else
				{
					// Any other target status throws here. The finally block below still closes
					// the rental object that was opened for write.
					throw new ArgumentException("nextStatusId");
				}

				try
				{
					// ID is non-zero here because Save succeeded above, so the state is linked to
					// a stored note.
					rentalObjectState.RentalNoteId = ID;
					Unlock();

					var rentalNote = Portal.OpenTypedItem<RentalNote>(ID, Nortavex.Business.Constants.CustomerServices.Objects.RentalNote.Id, OpenStyle.OpenForWrite);
					try
					{
						rentalNote.RentalStatusId = nextStatusId;
						using(var dbs = Portal.CreateTransactionalDBScript())
						{
							rentalObject.SaveAndCloseToDBScript(dbs, false);
							rentalObjectState.SaveAndCloseToDBScript(dbs, false);
							rentalNote.SaveAndCloseToDBScript(dbs, false);
							dbs.Execute();
						}
					}
					finally
					{
						BusinessItem.CloseItemIfOpen(rentalNote);
					}
				}
				finally
				{
					BusinessItem.CloseItemIfOpen(rentalObjectState);
				}
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(rentalObject);
			}

			UpdateProperties(false);
			Actions.Reset();
			UpdateToolBar();
			// Runs after the transaction has been committed, so the status updater sees the new
			// rental object state.
			ContainerFactory.GetItem<IRentalObjectStatusUpdater>(null).UpdateStatus();
		}

		/// <summary>
		/// Once the base rules leave the note editable, this method applies field rules that depend
		/// on the input mode, the transport and fuel products and the rental status. The status
		/// locks are applied last so that they override earlier settings.
		/// </summary>
		protected override void SetReadOnly()
		{
			base.SetReadOnly();

			if(!ReadOnly)
			{
				// Start and end readings can be edited only in StartEnd mode; in any other mode
				// they are made read-only and reset to 0.
				Properties["RentalDocument_StartQuantity"].SetReadOnlyAndResetValue(
					InputQuantityMode != RentalNoteInputQuantityMode.StartEnd,
					0);

				Properties["RentalDocument_EndQuantity"].SetReadOnlyAndResetValue(
					InputQuantityMode != RentalNoteInputQuantityMode.StartEnd,
					0);

				// The input quantity is reset only in None mode. The next statement then makes it
				// editable only in Quantity mode, so in StartEnd mode it is read-only but keeps
				// the value derived from the readings.
				Properties["RentalDocument_InputQuantity"].SetReadOnlyAndResetValue(
					InputQuantityMode == RentalNoteInputQuantityMode.None,
					0);

				Properties["RentalDocument_InputQuantity"].ReadOnly =
					InputQuantityMode != RentalNoteInputQuantityMode.Quantity;

				// Without a transport product variant, both transport flags are made read-only and
				// set to false.
				Properties["RentalDocument_TransportToLocation"].SetReadOnlyAndResetValue(
					TransportProductVariantId == 0,
					false);

				Properties["RentalDocument_TransportFromLocation"].SetReadOnlyAndResetValue(
					TransportProductVariantId == 0,
					false);

				// Must follow the flag updates above, because it reads each flag's ReadOnly state
				// and value.
				SetTranportCostsReadOnly();

				Properties["RentalDocument_FuelRefillQuantity"].SetReadOnlyAndResetValue(
					FuelProductVariantId == 0,
					0);

				// Status locks come after the mode rules, so a property locked by status stays
				// read-only even when its mode would allow editing.
				GetReadOnlyByRentStatusPropertyNames().ToList().ForEach(x => Properties[x].ReadOnly = true);

				SetRentDatesTimeControlsReadOnly();
			}
		}

		/// <summary>
		/// Applies the same exclusivity rule to the to-location and from-location transport costs.
		/// </summary>
		protected virtual void SetTranportCostsReadOnly()
		{
			SetTranportMutuallyExclusiveCostsReadOnly(
				"RentalDocument_TransportToLocationQuantity",
				"RentalDocument_TransportToLocationFlatRate",
				"RentalDocument_TransportToLocation");

			SetTranportMutuallyExclusiveCostsReadOnly(
				"RentalDocument_TransportFromLocationQuantity",
				"RentalDocument_TransportFromLocationFlatRate",
				"RentalDocument_TransportFromLocation");
		}

		/// <summary>
		/// Each cost can be edited only while its flag is editable and set and the other cost is
		/// zero. For example, quantity 5 with flat rate 0 locks the flat rate. The second call
		/// reads cost1 after the first call has run, so if cost1 was reset to 0 there, cost2 stays
		/// editable.
		/// </summary>
		protected void SetTranportMutuallyExclusiveCostsReadOnly(
			string cost1PropertyName,
			string cost2PropertyName,
			string flagPropertyName)
		{
			Properties[cost1PropertyName].SetReadOnlyAndResetValue(
				Properties[flagPropertyName].ReadOnly ||
					!Properties[flagPropertyName].ValueAsBoolean ||
					Properties[cost2PropertyName].ValueAsDecimal != 0,
				0);

			Properties[cost2PropertyName].SetReadOnlyAndResetValue(
				Properties[flagPropertyName].ReadOnly ||
					!Properties[flagPropertyName].ValueAsBoolean ||
					Properties[cost1PropertyName].ValueAsDecimal != 0,
				0);
		}

		/// <summary>
		/// The time pickers are disabled for date-only rent types. The method does nothing without
		/// a host, and skips any picker the layout lacks.
		/// </summary>
		private void SetRentDatesTimeControlsReadOnly()
		{
			if(Host != null)
			{
				var timePickerNames = new string[]
				{
					"RentalDocument_DateStart_Time",
					"RentalDocument_DateEnd_Time"
				};

				foreach(var timePickerName in timePickerNames)
				{
					var timePicker = Host[timePickerName];

					if(timePicker != null)
					{
						timePicker.Enabled = !RentDatesAsDateOnly;
					}
				}
			}
		}

		/// <summary>
		/// Validation order: planned dates, the date-only rule, actual dates, readings, the status
		/// transition, status-locked properties, the required start reading, transport exclusivity,
		/// and finally the interval check against other notes.
		/// </summary>
		protected override void OnBeforeSave(ref bool Cancel)
		{
			base.OnBeforeSave(ref Cancel);

			if(RentEndDate < RentStartDate)
			{
				var bp = Properties["RentalDocument_DateEnd"];
				throw new BW2InvalidDataException(
					bp,
					bp.FindControl(),
					null,
					GetCaptionByKey("ValidationRule_Activity_DateStartDateEnd"));
			}

			if(RentDatesAsDateOnly)
			{
				if(!RentStartDate.IsDateOnly() || !RentEndDate.IsDateOnly())
				{
					throw new ArgumentException(string.Format("Rent dates should have no time component [{0:g}, {1:g}]", RentStartDate, RentEndDate));
				}
			}

			if(RentInDate < RentOutDate)
			{
				var bp = Properties["RentalDocument_DateIn"];
				throw new BW2InvalidDataException(
					bp,
					bp.FindControl(),
					null,
					GetCaptionByKey("ValidationRule_Activity_DateStartDateEnd"));
			}

			// An end reading of zero counts as not yet entered, so start 120 with end 0 passes,
			// while end 100 with start 120 fails.
			if(EndQuantity != decimal.Zero && EndQuantity < StartQuantity)
			{
				var bp = Properties["RentalDocument_EndQuantity"];
				throw new BW2InvalidDataException(
					bp,
					bp.FindControl(),
					null,
					GetCaptionByKey("ValidationRule_RentalDocument_StartQuantityEndQuantity"));
			}

			AssertStatusTransition();

			// Uses the status being saved. A property locked in that status that changed since
			// load cancels the save and the message names every offending property.
			var readOnlyPropertiesChanged =
				GetReadOnlyByRentStatusPropertyNames()
					.Where(x => Properties[x].HasChanged)
					.ToList();
			if(readOnlyPropertiesChanged.Any())
			{
				throw new BW2CancelledException(
					"Properties " +
						string.Join(",", readOnlyPropertiesChanged) +
						" cannot be changed in status " +
						Portal.Cache.GetItemTextMedium(RentalStatusId));
			}

			// Once the rent has started in StartEnd mode, a start reading is required.
			if(RentalStatusId != Nortavex.Business.Constants.Sales.Dimensions.RentalStatusNotRented.Id &&
				InputQuantityMode == RentalNoteInputQuantityMode.StartEnd &&
				StartQuantity == decimal.Zero)
			{
				var bp = Properties["RentalDocument_StartQuantity"];
				throw new BW2DataMissingException(
					bp,
					bp.FindControl(),
					null);
			}

			// Both transport directions are checked here as well, because SetReadOnly's
			// exclusivity does not cover values changed by code.
			if(TransportFromLocationFlatRate != decimal.Zero &&
				TransportFromLocationQuantity != decimal.Zero)
			{
				throw new BW2CancelledException(
					"If transport flat rate price is defined, transport quantity should be zero");
			}

			if(TransportToLocationFlatRate != decimal.Zero &&
				TransportToLocationQuantity != decimal.Zero)
			{
				throw new BW2CancelledException(
					"If transport flat rate price is defined, transport quantity should be zero");
			}

			// Only runs when the actual out or in date changed, to limit the overlap check.
			if(RentIntervalChanged)
			{
				ContainerFactory.GetItem<IRentalIntervalValidator>(null).AssertRentalNoteInterval(
					ID,
					RentalObjectId,
					RentalInterval);
			}
		}

		/// <summary>
		/// Receives a warning when an invoicing item type has no product configured.
		/// </summary>
		private static readonly TraceSource trace = new TraceSource("Business.CustomerService");
		/// <summary>
		/// Pairs a rental object column with a note property. A null source marks a derived
		/// property that is cleared with the object and filled by the helpers in
		/// SetRentalObjectRelatedProperties. The target names also form the base of the status
		/// locks.
		/// </summary>
		private static readonly (string, string)[] RentalObjectToRentalNoteProperties = new (string, string)[]
		{
			("RentalObject_RentType_Dimension_ID", "RentalDocument_RentType_Dimension_ID"),
			("RentalObject_Product_ID", "RentalDocument_Product_ID"),
			("RentalObject_ProductVariant_ID", "RentalDocument_ProductVariant_ID"),
			("RentalObject_Transport_Product_ID", "RentalDocument_Transport_Product_ID"),
			("RentalObject_Transport_ProductVariant_ID", "RentalDocument_Transport_ProductVariant_ID"),
			("RentalObject_Fuel_Product_ID", "RentalDocument_Fuel_Product_ID"),
			("RentalObject_Fuel_ProductVariant_ID", "RentalDocument_Fuel_ProductVariant_ID"),
			("RentalObject_MinQuantityPerDay", "RentalDocument_MinQuantityPerDay"),
			("RentalObject_MaintenanceObject_ID", "SalesDocument_MaintenanceObject_ID"),

			(null, "RentalDocument_Fuel_Unit_ID"),
			(null, "RentalDocument_Transport_Unit_ID"),
			(null, "RentalDocument_Unit_ID"),
			(null, "RentalDocument_Provision_Product_ID"),
			(null, "RentalDocument_Provision_ProductVariant_ID"),
			(null, "RentalDocument_ProvisionFee"),
			(null, "RentalDocument_TransportFlatRate_Product_ID"),
			(null, "RentalDocument_TransportFlatRate_ProductVariant_ID"),
		};

		/// <summary>
		/// Changing any of these properties makes IsItemUpdateRequired true, so the item lines are
		/// recalculated on save.
		/// </summary>
		private static readonly string[] UpdateItemsOnChangePropertyNames = new string[]
		{
			"RentalDocument_RentalObject_ID",
			"RentalDocument_DateStart",
			"RentalDocument_DateEnd",
			"RentalDocument_TransportToLocationQuantity",
			"RentalDocument_TransportToLocationFlatRate",
			"RentalDocument_TransportFromLocationQuantity",
			"RentalDocument_TransportFromLocationFlatRate",
			"RentalDocument_FuelRefillQuantity",
			"RentalDocument_InputQuantity",
			"RentalDocument_ProvisionFee",
		};

		/// <summary>
		/// Locked from rent start onwards. The out date and start reading are fixed once the rent
		/// is running.
		/// </summary>
		private static readonly string[] ReadOnlyInStatusRentedPropertyNames = new string[]
		{
			"RentalDocument_RentalObject_ID",
			"RentalDocument_DateOut",
			"RentalDocument_StartQuantity",
		};

		/// <summary>
		/// Locked, in addition to the in-rent list, once the rent is finished.
		/// </summary>
		private static readonly string[] ReadOnlyInStatusRentFinishedPropertyNames = new string[]
		{
			"RentalDocument_DateIn",
			"RentalDocument_TransportToLocationQuantity",
			"RentalDocument_TransportToLocationFlatRate",
			"RentalDocument_TransportToLocation",
		};

		/// <summary>
		/// Whitelist of ((edit status, rental status) source, target) pairs. For example,
		/// (Released, InRent) may go to (Released, RentFinished). The only targets with a Deleted
		/// edit status come from NotRented sources, which limits deletion in OnDeleteItem. An
		/// unchanged pair is not listed, because the check runs only when something changed.
		/// </summary>
		private static readonly ((long, long), (long, long))[] AllowedStatusTransitions = new ((long, long), (long, long))[]
		{
			((Nortavex.Business.Constants.Sales.Dimensions.EditStatusInProcess.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusNotRented.Id), (Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusNotRented.Id)),
			((Nortavex.Business.Constants.Sales.Dimensions.EditStatusInProcess.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusNotRented.Id), (Nortavex.Business.Constants.Sales.Dimensions.EditStatusInProcess.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusInRent.Id)),
			((Nortavex.Business.Constants.Sales.Dimensions.EditStatusInProcess.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusNotRented.Id), (Nortavex.Business.Constants.Sales.Dimensions.EditStatusDeleted.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusNotRented.Id)),
			((Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusNotRented.Id), (Nortavex.Business.Constants.Sales.Dimensions.EditStatusInProcess.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusNotRented.Id)),
			((Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusNotRented.Id), (Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusInRent.Id)),
			((Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusNotRented.Id), (Nortavex.Business.Constants.Sales.Dimensions.EditStatusDeleted.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusNotRented.Id)),
			((Nortavex.Business.Constants.Sales.Dimensions.EditStatusInProcess.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusInRent.Id), (Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusInRent.Id)),
			((Nortavex.Business.Constants.Sales.Dimensions.EditStatusInProcess.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusInRent.Id), (Nortavex.Business.Constants.Sales.Dimensions.EditStatusInProcess.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id)),
			((Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusInRent.Id), (Nortavex.Business.Constants.Sales.Dimensions.EditStatusInProcess.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusInRent.Id)),
			((Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusInRent.Id), (Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id)),
			((Nortavex.Business.Constants.Sales.Dimensions.EditStatusInProcess.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id), (Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id)),
			((Nortavex.Business.Constants.Sales.Dimensions.EditStatusInProcess.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id), (Nortavex.Business.Constants.Sales.Dimensions.EditStatusInProcess.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusInRent.Id)),
			((Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id), (Nortavex.Business.Constants.Sales.Dimensions.EditStatusInProcess.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id)),
			((Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id), (Nortavex.Business.Constants.Sales.Dimensions.EditStatusClosed.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id)),
			((Nortavex.Business.Constants.Sales.Dimensions.EditStatusReleased.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id), (Nortavex.Business.Constants.Sales.Dimensions.EditStatusManuallyClosed.Id, Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id)),
		};

		/// <summary>
		/// Both parts of the source and both parts of the target must match one entry exactly.
		/// </summary>
		protected static bool IsStatusTransitionAllowed((long, long) source, (long, long) target)
		{
			return
				AllowedStatusTransitions.Any(x =>
					x.Item1.Item1 == source.Item1 &&
					x.Item1.Item2 == source.Item2 &&
					x.Item2.Item1 == target.Item1 &&
					x.Item2.Item2 == target.Item2);
		}

		/// <summary>
		/// A new note must be saved as InProcess and NotRented. An existing note is checked only
		/// when either status property changed, by comparing the loaded values with the current
		/// ones.
		/// </summary>
		protected virtual void AssertStatusTransition()
		{
			var editStatusProperty = Properties["SalesDocument_Edit_Status_Dimension_ID"];
			var rentalStatusProperty = Properties["RentalDocument_RentalStatus_Dimension_ID"];

			if(ID == 0)
			{
				if(editStatusProperty.ValueAsInt64 != Nortavex.Business.Constants.Sales.Dimensions.EditStatusInProcess.Id ||
					rentalStatusProperty.ValueAsInt64 != Nortavex.Business.Constants.Sales.Dimensions.RentalStatusNotRented.Id)
				{
					throw new BW2CancelledException(
						"Wrong status for new rental note (" +
							Portal.Cache.GetItemTextMedium(editStatusProperty.ValueAsInt64) +
							", " +
							Portal.Cache.GetItemTextMedium(rentalStatusProperty.ValueAsInt64) +
							")");
				}
			}
			else
			{
				if(editStatusProperty.HasChanged ||
					rentalStatusProperty.HasChanged)
				{
					// OriginalValue is an object, so it is converted to match the tuple shape used
					// in AllowedStatusTransitions.
					var source = (Convert.ToInt64(editStatusProperty.OriginalValue), Convert.ToInt64(rentalStatusProperty.OriginalValue));
					var target = (editStatusProperty.ValueAsInt64, rentalStatusProperty.ValueAsInt64);
					if(!IsStatusTransitionAllowed(source, target))
					{
						throw new BW2CancelledException(
							"Transition from status (" +
								Portal.Cache.GetItemTextMedium(source.Item1) +
								", " +
								Portal.Cache.GetItemTextMedium(source.Item2) +
								") to (" +
								Portal.Cache.GetItemTextMedium(target.Item1) +
								", " +
								Portal.Cache.GetItemTextMedium(target.Item2) +
								") not allowed");
					}

					// A fully invoiced note cannot be moved back to in process, even along an
					// allowed transition.
					if(target.Item1 == Nortavex.Business.Constants.Sales.Dimensions.EditStatusInProcess.Id &&
						Properties["SalesDocument_Invoice_Status_Dimension_ID"].ValueAsInt64 == Nortavex.Business.Constants.Sales.Dimensions.InvoiceStatusComplete.Id)
					{
						throw new LocalizableException("CompletelyInvoicedRentalNoteCannotBeChanged");
					}
				}
			}
		}

		/// <summary>
		/// Runs after the base save steps. Pause changes are added to the script before the items
		/// are recalculated; the recalculation reads pauses through LoadRentalPauseIntervals, which
		/// already includes the pending updater's interval.
		/// </summary>
		protected override void OnSaveInternal(DBScript dbs, Hashtable propertyResolver)
		{
			base.OnSaveInternal(dbs, propertyResolver);

			if(rentalNotePauseUpdater != null)
			{
				rentalNotePauseUpdater.SaveToDBScript(dbs);
			}

			if(IsItemUpdateRequired)
			{
				UpdateRentalNoteItemsToDBScript(dbs);
			}

			// Events are raised only for an existing note whose rental status changed, and only
			// for in rent and rent finished.
			if(ID != 0 && Properties["RentalDocument_RentalStatus_Dimension_ID"].HasChanged)
			{
				var service = ContainerFactory.GetItem<IRentalNoteStatusEventService>(null);
				var source = new RentalNoteStatusEventSource
				{
					Id = ID,
					Number = SalesDocumentNumber,
					RentalObjectId = RentalObjectId,
					ResponsibleEmployeeId = ResponsibleEmployeeId,
					StatusChangeDate = DateTime.Now,
				};

				if(RentalStatusId == Nortavex.Business.Constants.Sales.Dimensions.RentalStatusInRent.Id)
				{
					service.OnRentStartedToDBScript(dbs, source);
				}
				else if(RentalStatusId == Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id)
				{
					service.OnRentFinishedToDBScript(dbs, source);
				}
			}
		}

		/// <summary>
		/// Unchecked or hard deletes skip the status check. Otherwise the current status pair is
		/// read from the database, and Single throws unless exactly one row exists. Deletion is
		/// allowed only if moving to Deleted with the same rental status is whitelisted, which
		/// means only not-rented notes.
		/// </summary>
		public static void OnDeleteItem(long ItemID, BusinessObjectInfo BOI, DeleteInfo DeleteInfo)
		{
			if(DeleteInfo.IsDeletingUnchecked || DeleteInfo.HardDelete)
			{
				ReflectionInfo.InvokeBaseClass();
				return;
			}

			var sql = string.Format(
@"SELECT RentalDocument_RentalStatus_Dimension_ID, SalesDocument_Edit_Status_Dimension_ID
FROM terpRentalDocuments
JOIN terpSalesDocuments ON SalesDocument_ID = RentalDocument_ID
WHERE RentalDocument_ID = {0}",
				ItemID);

			var table = DeleteInfo.Portal.GetTableNoCacheUpdate(sql);
			var source = table
				.GetTableRows()
				.Select(r => (r.AsInt64("SalesDocument_Edit_Status_Dimension_ID"), r.AsInt64("RentalDocument_RentalStatus_Dimension_ID")))
				.Single();

			if(!IsStatusTransitionAllowed(
				source,
				(Nortavex.Business.Constants.Sales.Dimensions.EditStatusDeleted.Id, source.Item2)))
			{
				throw new LocalizableException("RentalNoteDeleteInWrongStatus");
			}

			ReflectionInfo.InvokeBaseClass();
		}

		/// <summary>
		/// A not-rented note cannot be invoiced. While in rent, each line's quantity is corrected
		/// to the partial amount due so far; a finished note transfers its lines without
		/// corrections.
		/// </summary>
		[CallableAction(CallableActionMode.None)]
		public void ProcessToInvoice()
		{
			if(RentalStatusId == Nortavex.Business.Constants.Sales.Dimensions.RentalStatusNotRented.Id)
				throw new InvalidOperationException("Rental note cannot be invoiced in status " + Portal.Cache.GetItemTextMedium(RentalStatusId));

			var transfer = CreateTypedItem<ProcessTo_Invoice>(Nortavex.Business.Constants.Sales.Objects.TransferToInvoice.Guid, false);

			transfer.Properties["Runtime_Source_Item_ID"].Value = ID;
			transfer.Properties["Runtime_Source_BusinessObject_Guid"].Value = BusinessObject.GUID;
			transfer.Properties["Runtime_Target_BusinessObject_Guid"].Value = Nortavex.Business.Constants.Sales.Objects.Invoice.Guid;
			transfer.Properties["Runtime_Source_Subject"].Value = Properties["SalesDocument_Subject"].ValueAsString;
			transfer.Properties["Runtime_Source_Number"].Value = SalesDocumentNumber.ToString();

			if(RentalStatusId == Nortavex.Business.Constants.Sales.Dimensions.RentalStatusInRent.Id)
			{
				foreach(var item in GetRentalNoteItemsForPartialInvoice())
				{
					transfer.AddQuantityCorrection(item.Id, item.Quantity);
				}
			}

			transfer.Show();
		}

		/// <summary>
		/// Gathers what earlier non-deleted invoices already billed for this note and sums it per
		/// item type. For example, rent lines of 5 and 3 become one Rent item of 8; price and
		/// discount are dropped. The reported quantity depends on the input mode and stays 0 in
		/// None mode.
		/// </summary>
		protected virtual IRentalInvoicingStrategy GetInvoicingStrategy()
		{
			var items = ToInvoicingItems(LoadInvoiceItems());

			items = items
				.GroupBy(x => x.ItemType)
				.Select(x => new RentalInvoicingItem { ItemType = x.Key, Quantity = x.Sum(y => y.Quantity) })
				.ToList();

			var quantity = 0m;

			if(InputQuantityMode == RentalNoteInputQuantityMode.StartEnd)
			{
				quantity = EndQuantity - StartQuantity;
			}
			else if(InputQuantityMode == RentalNoteInputQuantityMode.Quantity)
			{
				quantity = InputQuantity;
			}

			return GetInvoicingStrategy(items, quantity);
		}

		/// <summary>
		/// Used for the displayed estimate: nothing invoiced yet and no reported quantity.
		/// </summary>
		protected virtual IRentalInvoicingStrategy GetQuantityEstimationInvoicingStrategy()
		{
			return GetInvoicingStrategy(Array.Empty<RentalInvoicingItem>(), decimal.Zero);
		}

		/// <summary>
		/// Chooses a strategy by the rent type's strategy name. Both strategies get the planned
		/// interval, transport costs, fuel, existing invoice items and pauses; the hourly one also
		/// gets the minimum hours per day and the reported hours. Returns null for an unknown name:
		/// UpdateEstimatedQuantity then shows 0, while the save and invoicing paths throw.
		/// </summary>
		protected virtual IRentalInvoicingStrategy GetInvoicingStrategy(IReadOnlyList<RentalInvoicingItem> invoicedItems, decimal quantity)
		{
			var timeService = ContainerFactory.GetItem<ITimeService>(null);
			// Pauses are loaded before the name check, so the query runs even when null is
			// returned.
			var pauseIntervals = LoadRentalPauseIntervals();

			if(string.Equals(RentTypeStrategyName, "PerDayInvoicingStrategy"))
			{
				return new PerDayInvoicingStrategy(timeService, null)
				{
					RentalInterval = InvoicingInterval,
					TransportToLocation = new AdditionalCosts(TransportToLocationQuantity, TransportToLocationFlatRate),
					TransportFromLocation = new AdditionalCosts(TransportFromLocationQuantity, TransportFromLocationFlatRate),
					FuelRefillQuantity = FuelRefillQuantity,
					ExistingInvoiceItems = invoicedItems,
					PauseIntervals = pauseIntervals,
				};
			}
			else if(string.Equals(RentTypeStrategyName, "PerOperationHourInvoicingStrategy"))
			{
				return new PerOperationHourInvoicingStrategy(timeService, null)
				{
					MinimumHoursPerDay = MinQuantityPerDay,
					ReportedHours = quantity,
					RentalInterval = InvoicingInterval,
					TransportToLocation = new AdditionalCosts(TransportToLocationQuantity, TransportToLocationFlatRate),
					TransportFromLocation = new AdditionalCosts(TransportFromLocationQuantity, TransportFromLocationFlatRate),
					FuelRefillQuantity = FuelRefillQuantity,
					ExistingInvoiceItems = invoicedItems,
					PauseIntervals = pauseIntervals,
				};
			}

			return null;
		}

		/// <summary>
		/// Computes the partial invoice items and maps them to existing lines, so that each
		/// correction carries the id of a line on this note.
		/// </summary>
		private IReadOnlyList<RentalNoteItem> GetRentalNoteItemsForPartialInvoice()
		{
			var rentalNoteItems = LoadRentalNoteItems();
			var invoicingStrategy = GetInvoicingStrategy() ?? throw new InvalidOperationException("Invoicing strategy cannot be created");

			var invoicingItems = invoicingStrategy.GetPartialInvoiceItems();

			return ToRentalNoteItems(invoicingItems, rentalNoteItems);
		}

		/// <summary>
		/// Shows the rent quantity the strategy would produce. It is 0 for an open interval or an
		/// unknown strategy. SingleOrDefault throws if the strategy returns more than one Rent
		/// item.
		/// </summary>
		protected virtual void UpdateEstimatedQuantity()
		{
			if(InvoicingInterval.IsOpen)
			{
				Properties["RentalDocument_Quantity"].Value = 0;
				return;
			}

			IRentalInvoicingStrategy invoicingStrategy = GetQuantityEstimationInvoicingStrategy();

			if(invoicingStrategy == null)
			{
				Properties["RentalDocument_Quantity"].Value = 0;
				return;
			}

			IReadOnlyList<RentalInvoicingItem> invoicingItems = invoicingStrategy.GetInvoiceItems();

			Properties["RentalDocument_Quantity"].Value = (invoicingItems.SingleOrDefault(x => x.ItemType == RentalInvoicingItemTypes.Rent))?.Quantity ?? decimal.Zero;
		}

		/// <summary>
		/// Brings the stored product lines in line with the strategy's output: lines with no id are
		/// created, matched lines are updated, and lines whose variant no longer appears are
		/// deleted. Only lines mapped to a known item type are deleted, so manually added products
		/// are kept.
		/// </summary>
		protected virtual void UpdateRentalNoteItemsToDBScript(DBScript dbs)
		{
			IReadOnlyList<RentalNoteItem> rentalNoteItems = LoadRentalNoteItems();
			var invoicingStrategy = GetInvoicingStrategy() ?? throw new InvalidOperationException("Invoicing strategy cannot be created");

			IReadOnlyList<RentalInvoicingItem> invoicingItems = invoicingStrategy.GetInvoiceItems();

			IReadOnlyList<RentalNoteItem> newRentalNoteItems = ToRentalNoteItems(invoicingItems, rentalNoteItems);

			List<RentalNoteItem> newRentalNoteItemsWithoutId = newRentalNoteItems.Where(x => x.Id == 0).ToList();
			List<RentalNoteItem> newRentalNoteItemsWithId = newRentalNoteItems.Where(x => x.Id != 0).ToList();
			List<RentalNoteItem> rentalNoteItemsToDelete = rentalNoteItems
				.Where(x => !newRentalNoteItems.Any(y => y.ProductVariantId == x.ProductVariantId))
				.Where(x => ToInvoicingItem(x).ItemType != RentalInvoicingItemTypes.None)
				.ToList();

			if(newRentalNoteItemsWithoutId.Any())
			{
				// New lines are appended after the current highest node order, each taking the
				// next number.
				var nodeOrder = LoadItemMaxNodeOrder(0);

				foreach(var item in newRentalNoteItemsWithoutId)
				{
					var product = CreateRentalNoteItem(item, ++nodeOrder);
					try
					{
						product.SaveAndCloseToDBScript(dbs, false);
					}
					catch
					{
						BusinessItem.CloseItemIfOpen(product);

						throw;
					}
				}
			}

			foreach(var item in newRentalNoteItemsWithId)
			{
				// A line can never drop below what has already been invoiced from it.
				if(item.Quantity < item.InvoicedQuantity)
					throw new InvalidOperationException(string.Format("Item {0} with invoiced quantity {1} cannot be assigned quantity {2}", item.Id, item.InvoicedQuantity, item.Quantity));

				var product = UpdateRentalNoteItem(item);
				try
				{
					product.SaveAndCloseToDBScript(dbs, false);
				}
				catch
				{
					BusinessItem.CloseItemIfOpen(product);

					throw;
				}
			}

			foreach(var item in rentalNoteItemsToDelete)
			{
				// Any invoiced amount blocks deletion, so lines already billed are never removed.
				if(item.InvoicedQuantity > decimal.Zero)
					throw new InvalidOperationException(string.Format("Item {0} with quantity {1}, invoiced quantity {2} cannot be deleted", item.Id, item.Quantity, item.InvoicedQuantity));

				var deleteInfo = Portal.CreateDeleteInfo(null);
				deleteInfo.DeleteItem(item.Id, Nortavex.Business.Constants.Sales.Objects.ProductLine.Id);
				Portal.PerformDeleteInfo(deleteInfo, dbs);
			}
		}

		/// <summary>
		/// Reads this note's product lines fresh, without updating the cache, so each recalculation
		/// compares against stored data.
		/// </summary>
		protected virtual IReadOnlyList<RentalNoteItem> LoadRentalNoteItems()
		{
			var sql = string.Format(
@"SELECT SalesDocumentItem_ID, SalesDocumentItem_Product_ID, SalesDocumentItem_ProductVariant_ID, SalesDocumentItem_Quantity, SalesDocumentItem_Invoiced_Quantity
, SalesDocumentItem_Prize, SalesDocumentItem_DiscountPercent
FROM terpSalesDocumentsItems
WHERE SalesDocumentItem_SalesDocument_ID = {0}
AND SalesDocumentItem_BOID = {1}",
ID,
Nortavex.Business.Constants.Sales.Objects.ProductLine.Id);

			var table = Portal.GetTableNoCacheUpdate(sql);

			return table.GetTableRows().Select(r => TableRowToRentalNoteItem(r)).ToList();
		}

		/// <summary>
		/// Reads invoice product lines whose source item is one of this note's lines, skipping
		/// invoices in deleted edit status.
		/// </summary>
		protected virtual IReadOnlyList<RentalNoteItem> LoadInvoiceItems()
		{
			var sql = string.Format(
@"SELECT tInvoiceItems.SalesDocumentItem_ID, tInvoiceItems.SalesDocumentItem_Product_ID, tInvoiceItems.SalesDocumentItem_ProductVariant_ID
, tInvoiceItems.SalesDocumentItem_Quantity, tInvoiceItems.SalesDocumentItem_Prize, tInvoiceItems.SalesDocumentItem_DiscountPercent
, tInvoiceItems.SalesDocumentItem_Invoiced_Quantity
FROM terpSalesDocumentsItems tRentalNoteItems
JOIN terpSalesDocumentsItems tInvoiceItems ON tRentalNoteItems.SalesDocumentItem_ID = tInvoiceItems.SalesDocumentItem_SourceRental_SalesDocumentItem_ID
JOIN terpSalesDocuments tInvoices ON tInvoices.SalesDocument_ID = tInvoiceItems.SalesDocumentItem_SalesDocument_ID AND tInvoices.SalesDocument_BOID = {0}
AND tInvoices.SalesDocument_Edit_Status_Dimension_ID <> {1}
AND tInvoiceItems.SalesDocumentItem_BOID = {2} AND tRentalNoteItems.SalesDocumentItem_SalesDocument_ID = {3}",
Nortavex.Business.Constants.Sales.Objects.Invoice.Id,
Nortavex.Business.Constants.Sales.Dimensions.EditStatusDeleted.Id,
Nortavex.Business.Constants.Sales.Objects.ProductLine.Id,
ID
);

			var table = Portal.GetTable(sql);

			return table.GetTableRows().Select(r => TableRowToRentalNoteItem(r)).ToList();
		}

		/// <summary>
		/// A pause with no end runs until the actual in date. A pending updater's interval replaces
		/// the stored pause with the same id, or is added if no stored pause has that id.
		/// </summary>
		protected virtual IReadOnlyList<DateTimeInterval> LoadRentalPauseIntervals()
		{
			var sql = string.Format(
@"SELECT RentalPause_ID, RentalPause_DateStart, RentalPause_DateEnd
FROM terpRentalPauses
WHERE RentalPause_RentalDocument_ID = {0}",
ID);

			var table = Portal.GetTableNoCacheUpdate(sql);

			var pauseIntervals = table.GetTableRows().Select(r =>
				{
					var start = r.AsDateTime("RentalPause_DateStart");
					var end = r.AsNullableDateTime("RentalPause_DateEnd") ?? RentInDate;
					return new RentalPauseInterval(new DateTimeInterval(start, end), ID, r.AsInt64("RentalPause_ID"));
				})
				.ToList();

			if(rentalNotePauseUpdater != null)
			{
				pauseIntervals = pauseIntervals.Where(x => x.RentalPauseId != rentalNotePauseUpdater.RentalPauseInterval.RentalPauseId).ToList();
				pauseIntervals = pauseIntervals.Append(rentalNotePauseUpdater.RentalPauseInterval).ToList();
			}

			return pauseIntervals.Select(x => x.Interval).ToList();
		}

		/// <summary>
		/// Shared row mapper; both loaders select the same column names.
		/// </summary>
		protected static RentalNoteItem TableRowToRentalNoteItem(ITableRow r)
		{
			return new RentalNoteItem
			{
				Id = r.AsInt64("SalesDocumentItem_ID"),
				ProductId = r.AsInt64("SalesDocumentItem_Product_ID"),
				ProductVariantId = r.AsInt64("SalesDocumentItem_ProductVariant_ID"),
				Quantity = r.AsDecimal("SalesDocumentItem_Quantity"),
				InvoicedQuantity = r.AsDecimal("SalesDocumentItem_Invoiced_Quantity"),
				Price = r.AsDecimal("SalesDocumentItem_Prize"),
				DiscountPercent = r.AsDecimal("SalesDocumentItem_DiscountPercent"),
			};
		}

		/// <summary>
		/// Drops items with no product variant, logging a warning. Matches the rest to current
		/// lines by variant id, taking the first match, and copies its id and invoiced quantity, so
		/// UpdateRentalNoteItemsToDBScript updates that line instead of creating one.
		/// </summary>
		protected virtual IReadOnlyList<RentalNoteItem> ToRentalNoteItems(
			 IReadOnlyList<RentalInvoicingItem> invoicingItems,
			 IReadOnlyList<RentalNoteItem> currentRentalNoteItems)
		{
			var items = new List<RentalNoteItem>();

			foreach(var item in invoicingItems)
			{
				var rentalNoteItem = ToRentalNoteItem(item);

				if(rentalNoteItem.ProductVariantId == 0)
				{
					trace.Warning1($"Product not found for invoicing item type {item.ItemType}. No rental note item is created.");
				}
				else
				{
					var current = currentRentalNoteItems.FirstOrDefault(x => x.ProductVariantId == rentalNoteItem.ProductVariantId);

					if(current != null)
					{
						rentalNoteItem.Id = current.Id;
						rentalNoteItem.InvoicedQuantity = current.InvoicedQuantity;
					}

					items.Add(rentalNoteItem);
				}
			}

			return items;
		}

		/// <summary>
		/// Price and discount come from the strategy. For the provision line, missing values
		/// default to the note's provision fee and to either 0% or, when the account is flagged, a
		/// full 100% discount.
		/// </summary>
		protected virtual RentalNoteItem ToRentalNoteItem(RentalInvoicingItem item)
		{
			int discount = 100;
			var rentalNoteItem = new RentalNoteItem
			{
				Quantity = item.Quantity,
				Price = item.Price,
				DiscountPercent = item.DiscountPercent
			};

			switch(item.ItemType)
			{
				case RentalInvoicingItemTypes.Rent:
					rentalNoteItem.ProductId = ProductId;
					rentalNoteItem.ProductVariantId = ProductVariantId;
					break;

				case RentalInvoicingItemTypes.Provision:
					rentalNoteItem.ProductId = ProvisionProductId;
					rentalNoteItem.ProductVariantId = ProvisionProductVariantId;
					if(!rentalNoteItem.Price.HasValue)
					{
						rentalNoteItem.Price = ProvisionFee;
					}
					if(!rentalNoteItem.DiscountPercent.HasValue)
					{
						if(GetAccountNoProvisionFee())
						{
							rentalNoteItem.DiscountPercent = discount;
						}
						else
						{
							rentalNoteItem.DiscountPercent = 0;
						}
					}
					break;

				case RentalInvoicingItemTypes.Transportation:
					rentalNoteItem.ProductId = TransportProductId;
					rentalNoteItem.ProductVariantId = TransportProductVariantId;
					break;

				case RentalInvoicingItemTypes.TransportationFlatRate:
					rentalNoteItem.ProductId = TransportFlatRateProductId;
					rentalNoteItem.ProductVariantId = TransportFlatRateProductVariantId;
					break;

				case RentalInvoicingItemTypes.FuelRefill:
					rentalNoteItem.ProductId = FuelProductId;
					rentalNoteItem.ProductVariantId = FuelProductVariantId;
					break;
			}

			return rentalNoteItem;
		}

		protected virtual IReadOnlyList<RentalInvoicingItem> ToInvoicingItems(IReadOnlyList<RentalNoteItem> items)
		{
			var invoicingItems = new List<RentalInvoicingItem>();

			foreach(var rentalNoteItem in items)
			{
				var invoicingItem = ToInvoicingItem(rentalNoteItem);

				if(invoicingItem.ItemType != RentalInvoicingItemTypes.None)
					invoicingItems.Add(invoicingItem);
			}

			return invoicingItems;
		}

		/// <summary>
		/// Classifies a line by its variant id; the first matching role wins, and a line with no
		/// match keeps type None. ToInvoicingItems and the deletion filter rely on None to skip
		/// lines that belong to no role.
		/// </summary>
		protected virtual RentalInvoicingItem ToInvoicingItem(RentalNoteItem item)
		{
			var invoicingItem = new RentalInvoicingItem();

			if(item.ProductVariantId == ProductVariantId)
			{
				invoicingItem.ItemType = RentalInvoicingItemTypes.Rent;
			}
			else if(item.ProductVariantId == ProvisionProductVariantId)
			{
				invoicingItem.ItemType = RentalInvoicingItemTypes.Provision;
			}
			else if(item.ProductVariantId == TransportProductVariantId)
			{
				invoicingItem.ItemType = RentalInvoicingItemTypes.Transportation;
			}
			else if(item.ProductVariantId == TransportFlatRateProductVariantId)
			{
				invoicingItem.ItemType = RentalInvoicingItemTypes.TransportationFlatRate;
			}
			else if(item.ProductVariantId == FuelProductVariantId)
			{
				invoicingItem.ItemType = RentalInvoicingItemTypes.FuelRefill;
			}

			invoicingItem.Quantity = item.Quantity;
			invoicingItem.Price = item.Price;
			invoicingItem.DiscountPercent = item.DiscountPercent;

			return invoicingItem;
		}

		/// <summary>
		/// For an unsaved note, the parent link is a ResolveID on the note's GUID, because the ID
		/// is assigned only when the script runs. Price and discount are set only when known,
		/// otherwise the item keeps its own defaults. The item is closed if any step throws.
		/// </summary>
		protected virtual Product CreateRentalNoteItem(RentalNoteItem rentalNoteItem, double nodeOrder)
		{
			var item = (Product)CreateItem(Nortavex.Business.Constants.Sales.Objects.ProductLine.Guid, false);

			try
			{
				if(ID == 0)
				{
					item.Properties["SalesDocumentItem_SalesDocument_ID"].Value = new ResolveID(GUID);
				}
				else
				{
					item.Properties["SalesDocumentItem_SalesDocument_ID"].Value = ID;
				}

				item.Properties["SalesDocumentItem_NodeOrder"].Value = nodeOrder;
				item.Properties["SalesDocumentItem_Product_ID"].Value = rentalNoteItem.ProductId;
				item.Properties["SalesDocumentItem_ProductVariant_ID"].Value = rentalNoteItem.ProductVariantId;
				item.Properties["SalesDocumentItem_Quantity"].Value = rentalNoteItem.Quantity;

				if(rentalNoteItem.Price.HasValue)
				{
					item.Properties["SalesDocumentItem_Prize"].Value = rentalNoteItem.Price.Value;
				}

				if(rentalNoteItem.DiscountPercent.HasValue)
				{
					item.Properties["SalesDocumentItem_DiscountPercent"].Value = rentalNoteItem.DiscountPercent.Value;
				}
			}
			catch
			{
				BusinessItem.CloseItemIfOpen(item);

				throw;
			}

			return item;
		}

		/// <summary>
		/// Writes only values that differ, so unchanged properties are not marked as changed. A
		/// price or discount that is not set leaves the stored value as it is.
		/// </summary>
		protected virtual Product UpdateRentalNoteItem(RentalNoteItem rentalNoteItem)
		{
			var item = OpenTypedItem<Product>(rentalNoteItem.Id, Nortavex.Business.Constants.Sales.Objects.ProductLine.Id, default(OpenStyle));
			try
			{
				if(item.Properties["SalesDocumentItem_Quantity"].ValueAsDecimal != rentalNoteItem.Quantity)
				{
					item.Properties["SalesDocumentItem_Quantity"].Value = rentalNoteItem.Quantity;
				}
				if(rentalNoteItem.Price.HasValue)
				{
					if(item.Properties["SalesDocumentItem_Prize"].ValueAsDecimal != rentalNoteItem.Price.Value)
					{
						item.Properties["SalesDocumentItem_Prize"].Value = rentalNoteItem.Price.Value;
					}
				}
				if(rentalNoteItem.DiscountPercent.HasValue)
				{
					if(item.Properties["SalesDocumentItem_DiscountPercent"].ValueAsDecimal != rentalNoteItem.DiscountPercent.Value)
					{
						item.Properties["SalesDocumentItem_DiscountPercent"].Value = rentalNoteItem.DiscountPercent.Value;
					}
				}
			}
			catch
			{
				BusinessItem.CloseItemIfOpen(item);

				throw;
			}

			return item;
		}

		/// <summary>
		/// New notes start as not invoiced and not rented, which is the only status pair
		/// AssertStatusTransition accepts for ID 0.
		/// </summary>
		protected override void SetDefaultValues()
		{
			base.SetDefaultValues();

			Properties["SalesDocument_Invoice_Status_Dimension_ID"].ManagedValue = Nortavex.Business.Constants.Sales.Dimensions.InvoiceStatusNotInvoiced.Id;
			RentalStatusId = Nortavex.Business.Constants.Sales.Dimensions.RentalStatusNotRented.Id;
		}

		[CallableAction(CallableActionMode.None)]
		public void CaptureRentalNoteSignature()
		{
			// A finished rent uses its own signature field, with a 600 by 300 preview of the
			// default report; any other status uses the standard capture.
			if(RentalStatusId == Nortavex.Business.Constants.Sales.Dimensions.RentalStatusRentFinished.Id)
			{
				var signatureService = new CaptureSignatureService(this, "SignatureRentFinished");
				signatureService.CaptureSignatureWithPreview(Portal.GetItemGUIDbyID(this.GetDefaultReportID()), 600, 300);
			}
			else
			{
				CaptureSignature();
			}
		}

		[CallableAction(CallableActionMode.None)]
		public void CreateRepairServiceOrder()
		{
			// A repair team must be configured in the registry, otherwise a localized error stops
			// the action before any item is opened.
			var repairServiceOrderTeamId = Nortavex.Business.Constants.CustomerServices.Registry.RentalRepairServiceOrderTeam.ValueId;

			if(repairServiceOrderTeamId == 0)
				throw new LocalizableException("RentalRepairServiceOrderTeamNotDefined");

			SupportRequest supportRequest = null;

			var rentalObject = OpenTypedItem<RentalObject>(RentalObjectId, Nortavex.Business.Constants.CustomerServices.Objects.RentalObject.Id, OpenStyle.OpenForWrite);
			// Sets the rental object to repair and creates a support request copying the note's
			// account, contact, project and task. The subclass hook, the object and the request
			// are then committed in one transaction.
			try
			{
				rentalObject.SetStatusOnRepair();

				supportRequest = CreateTypedItem<SupportRequest>(Nortavex.Business.Constants.CustomerServices.Objects.SupportRequest.Guid, false);

				supportRequest.Properties["Case_Account_ID"].Value = AccountId;
				supportRequest.Properties["Case_AccountContact_ID"].Value = Properties["SalesDocument_AccountContact_ID"].ValueAsInt64;
				supportRequest.Properties["Case_Project_ID"].Value = Properties["SalesDocument_Project_ID"].ValueAsInt64;
				supportRequest.Properties["Case_ProjectTask_ID"].Value = Properties["SalesDocument_ProjectTask_ID"].ValueAsInt64;
				supportRequest.Properties["Case_AssignedTo_Team_ID"].Value = repairServiceOrderTeamId;
				supportRequest.Properties["Case_MaintenanceObject_ID"].Value = rentalObject.MaintenanceObjectId;

				var subject = new LocalizableMessage(
					"RepairServiceOrderSubject",
					"[{rentalObject:medium}] repair for rental note [{rentalNote}]");

				subject.SetId("rentalObject", rentalObject.ID);
				subject.SetString("rentalNote", SalesDocumentNumber.ToString());

				supportRequest.Properties["Case_Subject"].Value = LocalizableMessageTranslator.Translate(subject);

				using(var dbs = Portal.CreateTransactionalDBScript())
				{
					OnRepairServiceOrderCreated(dbs, supportRequest);
					rentalObject.SaveAndCloseToDBScript(dbs, false);
					supportRequest.SaveAndCloseToDBScript(dbs, false);
					dbs.Execute();
				}
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(supportRequest);
				BusinessItem.CloseItemIfOpen(rentalObject);
			}

			// The in-memory request was closed in the finally block, so it is reopened by the ID
			// resolved from its GUID before being shown.
			supportRequest = OpenTypedItem<SupportRequest>(
				 Portal.GetItemIDbyGUID(supportRequest.GUID),
				 Nortavex.Business.Constants.CustomerServices.Objects.SupportRequest.Id,
				 default(OpenStyle));

			supportRequest.Show();
		}

		/// <summary>
		/// Empty hook called inside the repair transaction before anything is saved; subclasses can
		/// add their own writes to the same script.
		/// </summary>
		protected virtual void OnRepairServiceOrderCreated(DBScript dbs, BusinessItem bi)
		{
		}
	}
}
