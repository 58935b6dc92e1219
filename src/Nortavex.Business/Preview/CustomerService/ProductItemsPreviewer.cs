/*
 * Shows the product lines of a sales document in a multi-select grid, where the document is the
 * delivery note linked to the currently selected case. GetGridInfo joins the column layout with
 * the query from GetSQL and wires three grid events to private handlers. Each handler opens the
 * selected case through the portal as a SupportRequest and works through it. The handlers either
 * open one line or create a line, or, after a yes/no prompt, delete the chosen lines and then
 * close the case.
 */
using System.Linq;
using System.Collections.Generic;
using System.Windows.Forms;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Cases;
using OblaTec.BusinessSuite.Sales;
using OblaTec.BW2Browser;
using static OblaTec.BW2Browser.BusinessObjects.BusinessItem;
using Nortavex.Controls.Preview.Activity;
using Nortavex.ObjectModel;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer;
using Nortavex.Previews.Previewer.ListOfItems.Grid;
using static Nortavex.Business.Constants;
using static Nortavex.Business.Constants.Sales;
using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.Preview.CustomerService
{
    public class ProductItemsPreviewer : GridPreviewerBase
    {
        public ProductItemsPreviewer(IGridWidget widget, IGridPreviewer gridPreviewer, ITemplatePreviewer templatePreviewer)
        {
            Widget = widget;
            GridPreviewer = gridPreviewer;
        }

        protected override string WidgetUserSettingsKey { get { return Constants.CustomerServices.ProductItems.WidgetUserSettingsKey; } }

        protected override string ItemIdFieldName { get { return Constants.CustomerServices.Fields.SalesDocumentItem_ID; } }

        protected override string ItemBoidFieldName { get { return Constants.CustomerServices.Fields.SalesDocumentItem_BOID; } }

        protected override Constants.Info ObjectInfo {get { return Constants.Sales.Objects.ProductLine; } }

        protected override ViewGridInfo GetGridInfo() {
            // Priority and flag show as pictures in columns fixed at 27 pixels. Position uses the
            // number format, while quantity, Prize and amount use the currency format string.
            // Every FieldName listed here is also selected by GetSQL.
            List<ViewColumnInfo> columns = new List<ViewColumnInfo> {
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.SalesDocumentItem_Priority_Dimension_ID, CaptionPictureName = Constants.Preview.Images.TableColumnHeaderPriority, CacheFormatInfo = DisplayFormat.Types.Info.PictureName, MinWidth = 27, MaxWidth = 27},
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.SalesDocumentItem_Flag_Dimension_ID, CaptionPictureName = Constants.Preview.Images.TableColumnHeaderFlag, CacheFormatInfo = DisplayFormat.Types.Info.PictureName, MinWidth = 27, MaxWidth = 27},
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.SalesDocumentItem_PositionNumber, CaptionKey = Constants.CustomerServices.Objects.PositionShort.Key, DisplayFormat = new DisplayFormatInfo{ FormatTypeName = DisplayFormat.Types.Info.Numeric, FormatString = DisplayFormat.NumberFormat }},
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.SalesDocumentItem_Product_ID, CaptionKey = "CustomerProductCode", CacheFormatInfo = Constants.CacheFormats.Short},
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.SalesDocumentItem_ProductVariant_ID, CaptionKey = "CustomerProductVariantCode", CacheFormatInfo = Constants.CacheFormats.Short},
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.SalesDocumentItem_Name, CaptionKey =  Constants.Common.Fields.Templates.Text},
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.SalesDocumentItem_Quantity, CaptionKey = Constants.Common.Fields.Templates.Quantity, DisplayFormat = new DisplayFormatInfo{ FormatTypeName = DisplayFormat.Types.Info.Numeric, FormatString = DisplayFormat.CurrencyFormat}},
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.SalesDocumentItem_Unit_ID, CaptionKey = Constants.Common.Fields.Templates.Unit_ID, CacheFormatInfo = Constants.CacheFormats.Medium},
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.SalesDocumentItem_Prize, CaptionKey = "*Prize", DisplayFormat = new DisplayFormatInfo{ FormatTypeName = DisplayFormat.Types.Info.Numeric, FormatString = DisplayFormat.CurrencyFormat }},
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.SalesDocumentItem_Amount, CaptionKey = "Amount", DisplayFormat = new DisplayFormatInfo{ FormatTypeName = DisplayFormat.Types.Info.Numeric, FormatString = DisplayFormat.CurrencyFormat }},
                            };
            // Rows are keyed by the item ID, and multi-selection lets the delete action receive
            // several rows at once. The menu actions use the same ID and BOID fields together with
            // the product-line object GUID.
            ViewGridInfo gridInfo = new ViewGridInfo
            {
                SQL = GetSQL(),
                Columns = columns,
                RowKeyFieldName = ItemIdFieldName,
                IsMultiSelection = true,
                MenuActions = new MenuActionsInfo { ItemIdFieldName = ItemIdFieldName, ItemBoidFieldName = ItemBoidFieldName, ItemTypeGuid = ObjectInfo.Guid },
            };
            // Actions gets a fresh list here, so this grid registers only the three actions added
            // below.
            gridInfo.Actions = new List<ActionInfo>();
            // A single click on the name cell opens that line, passing the value of the item ID
            // field to OpenProductItem.
            gridInfo.Actions.Add(new OpenItemActionInfo
                                       {
                                           EventName = Events.RowCellClickAction,
                                           EventFieldName = Constants.CustomerServices.Fields.SalesDocumentItem_Name,
                                           Clicks = 1,
                                           OpenItemIdFieldName = ItemIdFieldName,
                                           CustomAction = (id, i) => OpenProductItem(id, i),
                                       });
            // The new-item and delete events are routed to the handlers below, each receiving the
            // grid's IInteractive.
            gridInfo.Actions.Add(new CreateItemActionInfo { EventName = Events.NewItem, CustomAction = (businessObjectGuid, i) => CreateProductItem(businessObjectGuid, i) });
            gridInfo.Actions.Add(new DeleteItemActionInfo{ EventName = Events.DeleteItem, CustomAction = (ids, i) => DeleteProductItem(ids, i)});
            return gridInfo;
        }

        protected virtual CustomSQLInfo GetSQL()
        {
            // A group object filters on all of its member IDs, and any other object filters on its
            // own ID alone. For example, members 10 and 11 make the WHERE clause read IN (10, 11).
            IEnumerable<long> memberIds = ObjectInfo is Constants.BusinessObjectGroupInfo group ? group.MemberIds : new[] { ObjectInfo.Id };

            return new CustomSQLInfo
                   {
                       SelectSQLSection = $@"
SELECT TOP (@TopItemCount)
      [{Constants.CustomerServices.Fields.SalesDocumentItem_ID}]
    , [{Constants.CustomerServices.Fields.SalesDocumentItem_BOID}]
    , [{Constants.CustomerServices.Fields.SalesDocumentItem_Priority_Dimension_ID}]
    , [{Constants.CustomerServices.Fields.SalesDocumentItem_Flag_Dimension_ID}]
    , ROW_NUMBER() OVER (ORDER BY [{Constants.CustomerServices.Fields.SalesDocumentItem_NodeOrder}]) AS [{Constants.CustomerServices.Fields.SalesDocumentItem_PositionNumber}]
    , [{Constants.CustomerServices.Fields.SalesDocumentItem_Product_ID}]
    , [{Constants.CustomerServices.Fields.SalesDocumentItem_ProductVariant_ID}]
    , [{Constants.CustomerServices.Fields.SalesDocumentItem_Name}]
    , [{Constants.CustomerServices.Fields.SalesDocumentItem_Quantity}]
    , [{Constants.CustomerServices.Fields.SalesDocumentItem_Unit_ID}]
    , [{Constants.CustomerServices.Fields.SalesDocumentItem_Prize}]
    , [{Constants.CustomerServices.Fields.SalesDocumentItem_Amount}]
    , CASE WHEN {Constants.CustomerServices.Fields.SalesDocumentItem_Product_ID} IS NOT NULL THEN '' ELSE {Constants.CustomerServices.Fields.SalesDocumentItem_Description} END AS {Constants.CustomerServices.Fields.SalesDocumentItem_Description}
    , CASE WHEN {Constants.CustomerServices.Fields.SalesDocumentItem_Product_ID} <> {Constants.CustomerServices.Fields.SalesDocumentItem_ProductVariant_ID} AND COALESCE({Constants.CustomerServices.Fields.SalesDocumentItem_Name2},'')<>''
    THEN COALESCE({Constants.CustomerServices.Fields.SalesDocumentItem_Name},'') + ',' + ' ' + COALESCE({Constants.CustomerServices.Fields.SalesDocumentItem_Name2},'') 
    ELSE {Constants.CustomerServices.Fields.SalesDocumentItem_Name} END AS {Constants.CustomerServices.Fields.SalesDocumentItem_DisplayName}, {Constants.CustomerServices.Fields.SalesDocumentItem_IncludeInSum} AS InheritedIncludeInSum
    , CASE WHEN {Constants.CustomerServices.Fields.SalesDocumentItem_BOID} = {Constants.Sales.Objects.SubtotalLine.Id} THEN 1 ELSE 0 END AS IsSalesLineSubTotal
    , CASE WHEN SalesDocumentItem_SourceOrder_SalesDocumentItem_ID IS NOT NULL OR 
        SalesDocumentItem_SourceOffer_SalesDocumentItem_ID IS NOT NULL OR
        SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID IS NOT NULL OR
        SalesDocumentItem_SourceRental_SalesDocumentItem_ID IS NOT NULL THEN 1 ELSE 0 END AS LineHasSourceLine",

                       FromSQLSection = $@"
FROM terpSalesDocumentsItems INNER JOIN terpSalesDocumentsItems2 ON {Constants.CustomerServices.Fields.SalesDocumentItem_ID}=SalesDocumentItem2_ID",

                       WhereSQLSection = $@"
WHERE 
	{Constants.CustomerServices.Fields.SalesDocumentItem_BOID} IN ({string.Join(", ", memberIds)})
	AND {Constants.CustomerServices.Fields.SalesDocumentItem_SalesDocument_ID} = 
    (SELECT {Constants.CustomerServices.Fields.Case_DeliveryNote_SalesDocument_ID} FROM terpCases WHERE {Constants.CustomerServices.Fields.Case_ID} = @selectedItemId)"
                   };
        }

        /// <summary>
        /// Opens the selected case and shows it before opening and showing the line inside it. The
        /// cast throws InvalidCastException if the opened item is not a SupportRequest.
        /// </summary>
        private void OpenProductItem(long id, IInteractive i)
        {
            SupportRequest factory = (SupportRequest)DataProvider.Portal.OpenItem(DataProvider.SelectedItem.Id,
                                                                                    DataProvider.SelectedItem.Boid,
                                                                                    OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal);
            factory.Show();
            factory.OpenProductItem(id).Show();
        }

        private void DeleteProductItem(ICollection<ItemUniqueId> ids, IInteractive i)
        {
            // Any answer other than Yes returns before the case is opened. The prompt uses the
            // plural message key when more than one line is selected.
            if (i.Ask(new AskInformationInfo<YesNoResult> { Title = Constants.Common.Commands.Delete.Key, Message = ids.Count > 1 ? Constants.Shared.Messages.BW2ItemsDeletePrompt.Key : Constants.Shared.Messages.BW2ItemDeletePrompt.Key}) != YesNoResult.Yes) {
                return;
            }
            // Here the case is opened without being shown and serves only to run the deletes.
            SupportRequest factory = (SupportRequest)DataProvider.Portal.OpenItem(DataProvider.SelectedItem.Id,
                                                                                    DataProvider.SelectedItem.Boid,
                                                                                    OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal);
            // Lines are deleted with one call per ID. If a delete throws, the remaining IDs are
            // skipped, but the finally block still closes the case.
            try {
                foreach (ItemUniqueId itemId in ids) {
                    factory.DeleteProductItems(new[] { itemId.Id});
                }
            }
            finally
            {
                factory.Close();
            }
        }

        private void CreateProductItem(string businessObjectGuid, IInteractive i)
        {
            // Creation goes through the shown case form, and the line returned by
            // CreateProductItem is shown as well.
            SupportRequest factory = (SupportRequest)DataProvider.Portal.OpenItem(DataProvider.SelectedItem.Id,
                                                                                     DataProvider.SelectedItem.Boid,
                                                                                     OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal);
            factory.Show();

            factory.CreateProductItem().Show();
        }
    }
}
