/*
 * Previews sales delivery notes through the shared sales grid. It adds delivery-status and
 * invoice-status columns to the base columns, and both fields are already selected by the base
 * query.
 */
using Nortavex.Controls.Preview.Activity;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer;
using Nortavex.Previews.Previewer.ListOfItems.Grid;
using System.Collections.Generic;

namespace Nortavex.Business.Preview.Sales
{
    public class SalesDeliveryNotesPreviewer : SalesBasePreviewer
    {
        public SalesDeliveryNotesPreviewer(IGridWidget widget, IGridPreviewer gridPreviewer, ITemplatePreviewer templatePreviewer)
            : base(widget, gridPreviewer, templatePreviewer)
        {

        }

        protected override string WidgetUserSettingsKey { get { return "SalesDeliveryNotesWidgetUserSettingsKey"; } }

        protected override Constants.Info ObjectInfo
        {
            get { return Constants.Sales.Objects.DeliveryNote; }
        }

        /// <summary>
        /// Appends the two status columns after all base columns, so they appear last. No SQL
        /// change is needed because SalesBasePreviewer.GetSQL already selects both fields.
        /// </summary>
        protected override void InitViewColumns(List<ViewColumnInfo> columns)
        {
            columns.AddRange(new[]
            {
                new ViewColumnInfo
                {
                    FieldName = "SalesDocument_Delivery_Status_Dimension_ID",
                    CaptionKey = "*_DeliveryStatus_Dimension_ID",
                    CacheFormatInfo = "Medium"
                },
                new ViewColumnInfo
                {
                    FieldName = "SalesDocument_Invoice_Status_Dimension_ID",
                    CaptionKey = "*Document_Invoice_Status_Dimension_ID",
                    CacheFormatInfo = "Medium"
                }
            });

        }
    }
}
