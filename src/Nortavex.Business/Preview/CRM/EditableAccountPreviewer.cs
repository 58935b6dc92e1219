/*
 * Loads the selected account's row into an editable model for an account widget, writes that model
 * back to the account business item on save, and serves the widget's lookup lists, pickers and
 * call, e-mail and website buttons. The base class drives the flow: CreateViewControl builds the
 * widget once and registers this object as its controller, then GetModel reads a single row
 * through the template SQL. After that the widget calls back into the controller methods. GetModel
 * and the call and e-mail actions read DataProvider.SelectedItem, while SaveItem uses the id
 * stored in the model, so a save always targets the account that was loaded, even if the selection
 * has moved since.
 */
namespace Nortavex.Business.Preview.CRM
{
#region Using

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;

using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Preview.Account;
using Nortavex.Controls.SelectionItem;
using Nortavex.ObjectModel;
using Nortavex.Previews;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer;
using Nortavex.Utils;

#endregion Using

    /// <summary>
    /// Preview controller for one account: it loads the selected account into an editable model,
    /// writes edits back, and serves the widget's lookups, pickers and call, e-mail and website
    /// actions.
    /// </summary>
    public class EditableAccountPreviewer :
        PreviewerBase<EditableAccountWidgetModel, IEditableAccountWidget, ViewCustomInfo>,
        IEditableAccountWidgetController
    {
        /// <summary>
        /// Used only in CreateViewControl, to resolve the widget instance.
        /// </summary>
        private readonly IContainerContext container;
        /// <summary>
        /// Turns ids into display text. Single picker results and loaded personnel and parent names
        /// use the Medium format, and the lookup lists use Short.
        /// </summary>
        private readonly IBusinessItemTextService businessItemTextService;

        /// <summary>
        /// VisitWebSite compares these prefixes against a lowercased copy of the URL, so they must
        /// stay lowercase or they never match.
        /// </summary>
        private readonly static ICollection<string> urlStarts = new string[]
        {
            "http://", "https://",
        };

        /// <summary>
        /// Returns at most one row for the selected account. The column names here must match those
        /// read in GetModel and the property names written in SaveItem, or that field silently
        /// loads or saves nothing.
        /// </summary>
        private readonly TemplateSQLInfo sql = new TemplateSQLInfo 
        { 
            Text = @"
SELECT 
    [Account_Number],
    [Account_LastName],
    [Account_AddressLine1],
    [Account_AddressLine2],
    [Account_Street],
    [Account_POBox],
    [Account_PostalCode],
    [Account_City],
    [Account_Country_Dimension_ID],
    [Account_Latitude],
    [Account_Longitude],
    [Account_Phone1],
    [Account_Fax1],
    [Account_Email1],
    [Account_Website1],
    [Account_Sales_Status_Dimension_ID],
    [Account_Purchase_Status_Dimension_ID],
    [Account_Phone2],
    [Account_Phone3],
    [Account_Phone4],
    [Account_Email2],
    [Account_Email3],
    [Account_Email4],
    [Account_Language_Dimension_ID],
    [Account_Sales_Personnel_ID],
    [Account_Support_Personnel_ID],
    [Account_Purchase_Personnel_ID],
    [Account_Purchase_Support_Personnel_ID],
    [Account_Parent_Account_ID],
    [Account_Territory_Dimension_ID],
    [Account_Type_Dimension_ID],
    [Account_Sales_DiscountGroup_Dimension_ID],
    [Account_FirstContact_Dimension_ID],
    [Account_Remarks]
FROM [dbo].[terpAccounts]
WHERE [Account_ID] = @selectedItemId",
        };

        /// <summary>
        /// Only stores the dependencies; nothing is loaded here. A null container shows up only
        /// later, when CreateViewControl calls GetItem on it.
        /// </summary>
        public EditableAccountPreviewer(
            IContainerContext container,
            IBusinessItemTextService businessItemTextService)
        {
            this.container = container;
            this.businessItemTextService = businessItemTextService;
        }

        /// <summary>
        /// The widget comes from the container and is initialised once with captions. Most caption
        /// keys reuse the column names, so they share translations with the data fields.
        /// </summary>
        protected override IEditableAccountWidget CreateViewControl(Color backColor)
        {
            // The widget is fully configured through Init before it is handed back to the base
            // class.
            var control = this.container.GetItem<IEditableAccountWidget>();

            // The only caption keys that are not column names are the combined "PostalCode/City",
            // "AdditionalCommunication", "classification" and the button texts. All button images
            // are requested at an exact 16 by 16 size.
            EditableAccountWidgetInfo info = new EditableAccountWidgetInfo
            {
                BackColor = backColor,

                NumberCaption = this.GetTranslationText("Account_Number"),
                CompanyNameCaption = this.GetTranslationText("Account_LastName"),
                AddressLine1Caption = this.GetTranslationText("Account_AddressLine1"),
                AddressLine2Caption = this.GetTranslationText("Account_AddressLine2"),
                StreetCaption = this.GetTranslationText("Account_Street"),
                POBoxCaption = this.GetTranslationText("Account_POBox"),
                ZipCityCaption = this.GetTranslationText("PostalCode/City"),
                ZipCaption = this.GetTranslationText("Account_PostalCode"),
                CityCaption = this.GetTranslationText("Account_City"),
                CountryCaption = this.GetTranslationText("Account_Country_Dimension_ID"),
                LatitudeCaption = this.GetTranslationText("Account_Latitude"),
                LongitudeCaption = this.GetTranslationText("Account_Longitude"),
                PhoneNumberCaption = this.GetTranslationText("Account_Phone1"),
                FaxNumberCaption = this.GetTranslationText("Account_Fax1"),
                EmailCaption = this.GetTranslationText("Account_Email1"),
                WebsiteCaption = this.GetTranslationText("Account_Website1"),
                CustomerStatusCaption = this.GetTranslationText("Account_Sales_Status_Dimension_ID"),
                SupplierStatusCaption = this.GetTranslationText("Account_Purchase_Status_Dimension_ID"),
                AdditionalCommunicationCaption = this.GetTranslationText("AdditionalCommunication"),
                PhoneNumber2Caption = this.GetTranslationText("Account_Phone2"),
                PhoneNumber3Caption = this.GetTranslationText("Account_Phone3"),
                PhoneNumber4Caption = this.GetTranslationText("Account_Phone4"),
                Email2Caption = this.GetTranslationText("Account_Email2"),
                Email3Caption = this.GetTranslationText("Account_Email3"),
                Email4Caption = this.GetTranslationText("Account_Email4"),
                ClassificationCaption = this.GetTranslationText("classification"),
                LanguageCaption = this.GetTranslationText("Account_Language_Dimension_ID"),
                SalesPersonnelCaption = this.GetTranslationText("Account_Sales_Personnel_ID"),
                SupportPersonnelCaption = this.GetTranslationText("Account_Support_Personnel_ID"),
                PurchasePersonnelCaption = this.GetTranslationText("Account_Purchase_Personnel_ID"),
                PurchaseSupportPersonnelCaption = this.GetTranslationText("Account_Purchase_Support_Personnel_ID"),
                ParentAccountCaption = this.GetTranslationText("Account_Parent_Account_ID"),
                TerritoryCaption = this.GetTranslationText("Account_Territory_Dimension_ID"),
                TypeCaption = this.GetTranslationText("Account_Type_Dimension_ID"),
                SalesDiscountGroupCaption = this.GetTranslationText("Account_Sales_DiscountGroup_Dimension_ID"),
                FirstContactCaption = this.GetTranslationText("Account_FirstContact_Dimension_ID"),
                RemarksCaption = this.GetTranslationText("Account_Remarks"),

                SaveButtonCaption = new CaptionInfo
                {
                    Text = this.GetTranslationText("Save"),
                    Image = this.DataProvider.Portal.Images.GetImage(
                        "folder_saveto",
                        new Size(16, 16),
                        ImageCache.MatchingRule.Exact),
                },

                OpenSelectedItemCaption = new CaptionInfo
                {
                    Text = this.GetTranslationText("Edit"),
                    Image = this.DataProvider.Portal.Images.GetImage(
                        "GenOpenDetails",
                        new Size(16, 16),
                        ImageCache.MatchingRule.Exact),
                },

                MakePhoneCallCaption = new CaptionInfo
                {
                    Text = this.GetTranslationText("Call"),
                    Image = this.DataProvider.Portal.Images.GetImage(
                        "phone",
                        new Size(16, 16),
                        ImageCache.MatchingRule.Exact),
                },

                SendEmailCaption = new CaptionInfo
                {
                    Text = this.GetTranslationText("Email"),
                    Image = this.DataProvider.Portal.Images.GetImage(
                        "mail",
                        new Size(16, 16),
                        ImageCache.MatchingRule.Exact),
                },

                VisitWebSiteCaption = new CaptionInfo
                {
                    Text = this.GetTranslationText("WebSite"),
                    Image = this.DataProvider.Portal.Images.GetImage(
                        "website",
                        new Size(16, 16),
                        ImageCache.MatchingRule.Exact),
                },

                Controller = this,
            };

            // Because Controller is set to this, the widget's list, picker and button callbacks
            // all arrive at the methods in the controller region below.
            control.Init(info);

            return control;
        }

        #region IEditableAccountWidgetController

        /// <summary>
        /// Each lookup below lists the cached items of one business object or dimension, with an
        /// empty first entry.
        /// </summary>
        public ICollection<SelectableItemInfo> GetCountries(IInteractive interactive)
        {
            // Country, status, language, territory and discount group lists pass business object
            // ids, while GetTypes and GetFirstContacts pass dimension ids; all of them go through
            // the same cache lookup.
            return this.GetSelectableItems(interactive, Constants.Common.Objects.Country.Id);
        }

        public ICollection<SelectableItemInfo> GetCustomerSatatuses(IInteractive interactive)
        {
            return this.GetSelectableItems(interactive, Constants.Accounts.Objects.CustomerStatus.Id);
        }

        public ICollection<SelectableItemInfo> GetSupplierStatuses(IInteractive interactive)
        {
            return this.GetSelectableItems(interactive, Constants.Accounts.Objects.SupplierStatus.Id);
        }

        public ICollection<SelectableItemInfo> GetLanguages(IInteractive interactive)
        {
            return this.GetSelectableItems(interactive, Constants.Common.Objects.Language.Id);
        }

        public ICollection<SelectableItemInfo> GetTerritories(IInteractive interactive)
        {
            return this.GetSelectableItems(interactive, Constants.Accounts.Objects.Area.Id);
        }

        public ICollection<SelectableItemInfo> GetTypes(IInteractive interactive)
        {
            // Type is a dimension id rather than an object id, but GetSelectableItems treats both
            // the same way.
            return this.GetSelectableItems(interactive, Constants.Accounts.Dimensions.Type.Id);
        }

        public ICollection<SelectableItemInfo> GetSalesDiscountGroups(IInteractive interactive)
        {
            return this.GetSelectableItems(interactive, Constants.Accounts.Objects.DiscountGroup.Id);
        }

        public ICollection<SelectableItemInfo> GetFirstContacts(IInteractive interactive)
        {
            // Like GetTypes, this passes a dimension id to the shared cache lookup.
            return this.GetSelectableItems(interactive, Constants.Accounts.Dimensions.FirstContact.Id);
        }

        /// <summary>
        /// Employee and parent-account pickers share SelectItem and differ only in the group they
        /// search.
        /// </summary>
        public SelectableItemInfo? SelectEmployee(
            IInteractive interactive, SelectableItemInfo? selectedItem, string searchText)
        {
            // TrySelectItem takes a group guid string, so the picker passes the Employees group's
            // Guid rather than an Id.
            return this.SelectItem(interactive, selectedItem, searchText, Constants.Organization.Groups.Employees.Guid);
        }

        public SelectableItemInfo? SelectAccount(
            IInteractive interactive, SelectableItemInfo? selectedItem, string searchText)
        {
            // Parent-account selection searches the Accounts group, so any account can be picked
            // as parent.
            return this.SelectItem(interactive, selectedItem, searchText, Constants.Accounts.Groups.Accounts.Guid);
        }

        /// <summary>
        /// Does no work in either branch, so pending edits in the model are neither saved nor
        /// discarded here.
        /// </summary>
        public async Task CloseModel(IInteractive interactive, EditableAccountWidgetModel model)
        {
            if (model == null)
            {
                return;
            }

            // Awaiting an already completed task keeps the method async without doing anything, so
            // it finishes synchronously.
            await Task.CompletedTask;
        }

        /// <summary>
        /// Does nothing without a model or once the data provider is closed.
        /// </summary>
        public async Task SaveItem(IInteractive interactive, EditableAccountWidgetModel model)
        {
            // A null model returns before the data provider is touched.
            if (model == null)
            {
                return;
            }

            // Checked before any item is opened, so nothing is left open against a closed
            // provider.
            if (this.DataProvider.IsClosed)
            {
                return;
            }


            // Opening the item runs off the calling thread; the property writes below happen after
            // the await.
            var businessItem = await Task.Run(() =>
            {
                // Only the model's id is passed, unlike the call and e-mail actions, which also
                // pass the Boid. OpenForWrite is needed for the property writes that follow.
                return this.DataProvider.Portal.OpenItem(
                    model.SelectedItem.Id, BusinessItem.OpenStyle.OpenForWrite);
            });

            // The try starts only after OpenItem returns, so an exception from OpenItem propagates
            // from the await with nothing to close.
            try
            {
                // Every editable field is written back, including unchanged ones.
                businessItem.Properties["Account_LastName"].Value = model.CompanyName;
                // Each key must exist in the item's Properties and match the SQL column read in
                // GetModel, or that field does not round-trip.
                businessItem.Properties["Account_AddressLine1"].Value = model.AddressLine1;
                businessItem.Properties["Account_AddressLine2"].Value = model.AddressLine2;
                businessItem.Properties["Account_Street"].Value = model.Street;
                businessItem.Properties["Account_POBox"].Value = model.POBox;
                businessItem.Properties["Account_PostalCode"].Value = model.Zip;
                businessItem.Properties["Account_City"].Value = model.City;
                // Lookup-backed ids are written exactly as the model holds them, unlike the
                // personnel and parent pickers below, which map an empty selection to null.
                businessItem.Properties["Account_Country_Dimension_ID"].Value = model.CountryId;
                // GetModel turns a stored 0 into null, so an untouched 0 coordinate is loaded as
                // null and written back as null on save.
                businessItem.Properties["Account_Latitude"].Value = model.GeoLatitude;
                businessItem.Properties["Account_Longitude"].Value = model.GeoLongitude;
                businessItem.Properties["Account_Phone1"].Value = model.PhoneNumber;
                businessItem.Properties["Account_Fax1"].Value = model.FaxNumber;
                businessItem.Properties["Account_Email1"].Value = model.Email;
                businessItem.Properties["Account_Website1"].Value = model.Website;
                businessItem.Properties["Account_Sales_Status_Dimension_ID"].Value = model.CustomerStatusId;
                businessItem.Properties["Account_Purchase_Status_Dimension_ID"].Value = model.SupplierStatusId;
                businessItem.Properties["Account_Phone2"].Value = model.PhoneNumber2;
                businessItem.Properties["Account_Phone3"].Value = model.PhoneNumber3;
                businessItem.Properties["Account_Phone4"].Value = model.PhoneNumber4;
                businessItem.Properties["Account_Email2"].Value = model.Email2;
                businessItem.Properties["Account_Email3"].Value = model.Email3;
                businessItem.Properties["Account_Email4"].Value = model.Email4;
                businessItem.Properties["Account_Language_Dimension_ID"].Value = model.LanguageId;
                // A cleared picker writes null rather than 0, so the reference is removed.
                businessItem.Properties["Account_Sales_Personnel_ID"].Value = model.SalesPersonnel.HasValue ? model.SalesPersonnel.Value.Id : (long?)null;
                businessItem.Properties["Account_Support_Personnel_ID"].Value = model.SupportPersonnel.HasValue ? model.SupportPersonnel.Value.Id : (long?)null;
                businessItem.Properties["Account_Purchase_Personnel_ID"].Value = model.PurchasePersonnel.HasValue ? model.PurchasePersonnel.Value.Id : (long?)null;
                businessItem.Properties["Account_Purchase_Support_Personnel_ID"].Value = model.PurchaseSupportPersonnel.HasValue ? model.PurchaseSupportPersonnel.Value.Id : (long?)null;
                businessItem.Properties["Account_Parent_Account_ID"].Value = model.ParentAccount.HasValue ? model.ParentAccount.Value.Id : (long?)null;
                businessItem.Properties["Account_Territory_Dimension_ID"].Value = model.TerritoryId;
                businessItem.Properties["Account_Type_Dimension_ID"].Value = model.TypeId;
                businessItem.Properties["Account_Sales_DiscountGroup_Dimension_ID"].Value = model.SalesDiscountGroupId;
                businessItem.Properties["Account_FirstContact_Dimension_ID"].Value = model.FirstContactId;
                // Remarks is the last field written. Number is loaded in GetModel but never
                // written, so it stays read-only through this path.
                businessItem.Properties["Account_Remarks"].Value = model.Remarks;

                // SaveAndClose closes the item on success. If a property write or the save throws,
                // the item is still open and the finally block closes it. The model is marked
                // unchanged only when the save went through, so failed edits are still offered.
                if (await Task.Run(() => businessItem.SaveAndClose()))
                {
                    // This line runs only when SaveAndClose returns true. On a false result the
                    // item may still be open, and the finally block closes it.
                    model.HasChanged = false;
                }
            }
            finally
            {
                // A null item counts as closed, so Close is only called on a live, still-open
                // item.
                if ((businessItem?.IsClosed ?? true) == false)
                {
                    // Runs after a failed save or a thrown exception; after a successful
                    // SaveAndClose, IsClosed is expected to be true and this is skipped.
                    businessItem.Close();
                }
            }
        }

        /// <summary>
        /// Id 0 means no item, so nothing is opened.
        /// </summary>
        public async Task ShowSelectedItem(IInteractive interactive, long id)
        {
            if (id == 0)
            {
                return;
            }

            // The single-argument OpenItem is used, with no write style and no Boid, because the
            // item is only displayed and never modified here.
            var businessItem = await Task.Run(() =>
            {

                return this.DataProvider.Portal.OpenItem(id);
            });

            // Show runs after the await, once the item has been opened off the calling thread.
            // Unlike the other actions, this item is not closed here.
            businessItem.Show();
        }

        /// <summary>Makes a phone call.</summary>
        public async Task MakePhoneCall(
            IInteractive interactive, string phoneNumber)
        {
            // An empty number returns before the selection is read or any item is opened.
            if (phoneNumber.IsEmpty())
            {
                return;
            }

            // The activity is attached to whatever account is currently selected, not to the
            // model, so this works without a loaded model.
            var selectedItemId = this.DataProvider.SelectedItem;
            if (selectedItemId.IsEmpty)
            {
                return;
            }

            // The account is opened for change because the activity is created as a child of it.
            var businessItem = await Task.Run(() =>
            {
                // Passing both Id and Boid opens the exact selected object type for writing, which
                // CreateItem needs on the parent.
                return this.DataProvider.Portal.OpenItem(
                    selectedItemId.Id,
                    selectedItemId.Boid,
                    BusinessItem.OpenStyle.OpenForWrite);
            });

            try
            {
                // The guid chooses the telephone-call activity type, which is created as a child
                // of the opened account.
                var callItem = businessItem.CreateItem(
                    Constants.Activities.Objects.TelephoneCall.Guid);

                // The number is stored exactly as passed, with no formatting or validation.
                callItem.Properties["Activity_To"].Value = phoneNumber;

                // The new activity is shown before the account is closed. The account is closed
                // whether creation succeeded or not.
                callItem.Show();
            }
            finally
            {
                // The account is always closed, even if CreateItem, the property write or Show
                // throws. The new activity is not closed here.
                businessItem.Close();
            }
        }

        /// <summary>
        /// Same flow as MakePhoneCall, but it creates an e-mail activity addressed to emailTo.
        /// </summary>
        public async Task SendEmail(
            IInteractive interactive, string emailTo)
        {
            // An empty address returns before any item is opened.
            if (emailTo.IsEmpty())
            {
                return;
            }

            // As in MakePhoneCall, the parent comes from the current selection rather than from
            // the model.
            var selectedItemId = this.DataProvider.SelectedItem;
            if (selectedItemId.IsEmpty)
            {
                return;
            }

            var businessItem = await Task.Run(() =>
            {
                return this.DataProvider.Portal.OpenItem(
                    selectedItemId.Id,
                    selectedItemId.Boid,
                    BusinessItem.OpenStyle.OpenForWrite);
            });

            try
            {
                // Only the activity guid differs from MakePhoneCall, and this creates an e-mail
                // activity.
                var callItem = businessItem.CreateItem(
                    Constants.Activities.Objects.Email.Guid);

                // Sets the recipient field exactly as passed.
                callItem.Properties["Activity_To"].Value = emailTo;

                callItem.Show();
            }
            finally
            {
                // Closes the opened account whatever happened in the try block.
                businessItem.Close();
            }
        }

        public async Task VisitWebSite(
            IInteractive interactive, string url)
        {
            if (url.IsEmpty())
            {
                return;
            }

            // InvariantCulture keeps the lowercasing independent of the user's culture, so the
            // prefix checks behave the same on every machine.
            var lowerUrl = url.ToLower(CultureInfo.InvariantCulture);
            if (urlStarts.Any(i => lowerUrl.StartsWith(i)))
            {
                // The original, not the lowercased, string is launched, so case-sensitive parts of
                // a path are kept.
                Process.Start(url);
            }
            else if (lowerUrl.StartsWith("www."))
            {
                Process.Start("http://" + url);
            }

            // Keeps the async signature; the launch above is synchronous.
            await Task.CompletedTask;
        }

        #endregion IEditableAccountWidgetController

        /// <summary>
        /// Returns null when nothing is selected or the query finds no row, so the view has no
        /// model to show.
        /// </summary>
        protected override async Task<EditableAccountWidgetModel> GetModel()
        {
            // The id and Boid captured here are stored in the model, and SaveItem later uses that
            // id.
            var selectedItemId = this.DataProvider.SelectedItem;
            if (selectedItemId.IsEmpty)
            {
                return null;
            }

            // The local sql shadows the field: this.sql is the template, and the local holds what
            // GetSQL returns from it.
            var sql = this.DataProvider.GetSQL(this.sql);

            var table = await this.DataProvider.GetTableAsync(sql);
            // Both a failed query (null) and a missing account (no rows) result in no model.
            if (table == null || table.RowCount == 0)
            {
                return null;
            }

            // A stored coordinate of exactly 0 is treated as unset and becomes null below, so a
            // real 0 latitude or longitude shows as empty.
            decimal geoLatitude = table.GetValueAsDecimal(0, "Account_Latitude");
            // Only row 0 is read. Because the query filters on a single Account_ID, any further
            // row would be ignored.
            decimal geoLongitude = table.GetValueAsDecimal(0, "Account_Longitude");
            // Personnel and parent ids of 0 mean no assignment and give a null selection;
            // otherwise the display name is looked up by Description.
            long salesPersonnelId = table.GetValueAsInt64(0, "Account_Sales_Personnel_ID");
            // Each id below is read once into a local so it can be tested for 0 and also stored,
            // without reading the table twice.
            long supportPersonnelId = table.GetValueAsInt64(0, "Account_Support_Personnel_ID");
            long purchasePersonnelId = table.GetValueAsInt64(0, "Account_Purchase_Personnel_ID");
            long purchaseSupportPersonnelId = table.GetValueAsInt64(0, "Account_Purchase_Support_Personnel_ID");
            long parentAccountId = table.GetValueAsInt64(0, "Account_Parent_Account_ID");

            // HasChanged is not set here, so a freshly loaded model keeps whatever default the
            // model type gives it.
            var model = new EditableAccountWidgetModel
            {
                SelectedItem = selectedItemId,

                Number = table.GetValueAsString(0, "Account_Number"),
                CompanyName = table.GetValueAsString(0, "Account_LastName"),
                AddressLine1 = table.GetValueAsString(0, "Account_AddressLine1"),
                AddressLine2 = table.GetValueAsString(0, "Account_AddressLine2"),
                Street = table.GetValueAsString(0, "Account_Street"),
                POBox = table.GetValueAsString(0, "Account_POBox"),
                Zip = table.GetValueAsString(0, "Account_PostalCode"),
                City = table.GetValueAsString(0, "Account_City"),
                CountryId = table.GetValueAsInt64(0, "Account_Country_Dimension_ID"),
                GeoLatitude = (geoLatitude == 0) ? (decimal?)null : geoLatitude,
                GeoLongitude = (geoLongitude == 0) ? (decimal?)null : geoLongitude,
                PhoneNumber = table.GetValueAsString(0, "Account_Phone1"),
                FaxNumber = table.GetValueAsString(0, "Account_Fax1"),
                Email = table.GetValueAsString(0, "Account_Email1"),
                Website = table.GetValueAsString(0, "Account_Website1"),
                CustomerStatusId = table.GetValueAsInt64(0, "Account_Sales_Status_Dimension_ID"),
                SupplierStatusId = table.GetValueAsInt64(0, "Account_Purchase_Status_Dimension_ID"),
                PhoneNumber2 = table.GetValueAsString(0, "Account_Phone2"),
                PhoneNumber3 = table.GetValueAsString(0, "Account_Phone3"),
                PhoneNumber4 = table.GetValueAsString(0, "Account_Phone4"),
                Email2 = table.GetValueAsString(0, "Account_Email2"),
                Email3 = table.GetValueAsString(0, "Account_Email3"),
                Email4 = table.GetValueAsString(0, "Account_Email4"),
                LanguageId = table.GetValueAsInt64(0, "Account_Language_Dimension_ID"),
                SalesPersonnel = (salesPersonnelId == 0) ? (SelectableItemInfo?)null : new SelectableItemInfo { Id = salesPersonnelId, Name = this.businessItemTextService.GetText(salesPersonnelId, ItemCacheFormat.Medium), },
                SupportPersonnel = (supportPersonnelId == 0) ? (SelectableItemInfo?)null : new SelectableItemInfo { Id = supportPersonnelId, Name = this.businessItemTextService.GetText(supportPersonnelId, ItemCacheFormat.Medium), },
                PurchasePersonnel = (purchasePersonnelId == 0) ? (SelectableItemInfo?)null : new SelectableItemInfo { Id = purchasePersonnelId, Name = this.businessItemTextService.GetText(purchasePersonnelId, ItemCacheFormat.Medium), },
                PurchaseSupportPersonnel = (purchaseSupportPersonnelId == 0) ? (SelectableItemInfo?)null : new SelectableItemInfo { Id = purchaseSupportPersonnelId, Name = this.businessItemTextService.GetText(purchaseSupportPersonnelId, ItemCacheFormat.Medium), },
                ParentAccount = (parentAccountId == 0) ? (SelectableItemInfo?)null : new SelectableItemInfo { Id = parentAccountId, Name = this.businessItemTextService.GetText(parentAccountId, ItemCacheFormat.Medium), },
                TerritoryId = table.GetValueAsInt64(0, "Account_Territory_Dimension_ID"),
                TypeId = table.GetValueAsInt64(0, "Account_Type_Dimension_ID"),
                SalesDiscountGroupId = table.GetValueAsInt64(0, "Account_Sales_DiscountGroup_Dimension_ID"),
                FirstContactId = table.GetValueAsInt64(0, "Account_FirstContact_Dimension_ID"),
                Remarks = table.GetValueAsString(0, "Account_Remarks"),
            };

            // The returned model is what the widget edits and later passes back to SaveItem and
            // CloseModel.
            return model;
        }

        /// <summary>
        /// Builds the list for one lookup: a default entry followed by one entry per cached id, in
        /// the order GetItemsText returns them. For example, three cached countries give a list of
        /// four entries, with the default first.
        /// </summary>
        private ICollection<SelectableItemInfo> GetSelectableItems(IInteractive interactive, long boId)
        {
            // The leading default entry lets the user pick "nothing" in each list, and the list is
            // never empty even when the cache has no items.
            var selectableItems = new List<SelectableItemInfo>
            {
                default(SelectableItemInfo),
            };

            // Only items already in the portal cache are offered, so an object type with nothing
            // cached yields just the default entry.
            var cachedIds = this.DataProvider.Portal.Cache.GetCachedIDs(boId);

            // List entries are named by Code, while picker selections use Description.
            var pairs = this.businessItemTextService.GetItemsText(cachedIds, ItemCacheFormat.Short);

            // Each key becomes the entry's Id and each text its Name.
            selectableItems.AddRange(pairs.Select(i => new SelectableItemInfo { Id = i.Key, Name = i.Value, }));

            return selectableItems;
        }

        /// <summary>
        /// Returns the chosen item, the unchanged current item when nothing new is chosen, or null
        /// when the resulting id is 0.
        /// </summary>
        private SelectableItemInfo? SelectItem(
            IInteractive interactive, SelectableItemInfo? selectedItem, string searchText, string boGuid)
        {
            // 0 stands for no current selection, and it is also the value that makes the method
            // return null at the end.
            long itemId = selectedItem?.Id ?? 0;

            // Search text equal to the current item's name is treated as no search, so the picker
            // opens on the current id instead of searching for its own name.
            if (searchText.IsEmpty() == false)
            {
                // With no current item, Equals(null) is false and the text is searched as typed.
                // For example, if the current item is named "Smith" and the text is "Smith", the
                // picker opens without a search, while "Smi" runs a search.
                if (searchText.Equals(selectedItem?.Name))
                {
                    searchText = null;
                }
            }

            // Re-checked because the block above may have cleared searchText.
            if (searchText.IsEmpty() == false)
            {
                // If the text search finds nothing, the current id is kept.
                if (interactive.TrySelectItem(boGuid, searchText, out var selectedId))
                {
                    // The found id replaces the current one only when TrySelectItem reports
                    // success.
                    itemId = selectedId;
                }
            }
            else
            {
                // With no search text, the picker starts from the current id and may replace it by
                // reference.
                interactive.TrySelectItem(boGuid, ref itemId);
            }

            // The name is looked up again in Medium format even when the id is unchanged, so the
            // returned name reflects the current item text.
            if (itemId != 0)
            {
                return new SelectableItemInfo
                {
                    Id = itemId,
                    Name = businessItemTextService.GetText(itemId, ItemCacheFormat.Medium),
                };
            }

            // Reached when there was no current item and nothing was chosen, or when the picker
            // set the id to 0.
            return null;
        }

        /// <summary>
        /// Every caption in CreateViewControl goes through this method, so each key is passed to
        /// the portal's translation as given.
        /// </summary>
        private string GetTranslationText(string text)
        {
            return this.DataProvider.Portal.Translation.GetTranslationText(text);
        }
    }
}
