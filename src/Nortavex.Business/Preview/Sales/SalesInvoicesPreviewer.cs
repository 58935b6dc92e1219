/*
 * Binds the shared sales grid to one document type and one settings entry. The base class reads
 * both while it builds the grid and the query.
 */
using Nortavex.Controls.Preview.Activity;
using Nortavex.Previews.Previewer;
using Nortavex.Previews.Previewer.ListOfItems.Grid;

namespace Nortavex.Business.Preview.Sales
{
    /// <summary>
    /// Sales documents of the invoice type, using the base columns and query.
    /// </summary>
    public class SalesInvoicesPreviewer : SalesBasePreviewer
    {
        /// <summary>
        /// The arguments pass straight to the base constructor, which keeps the widget and the grid
        /// previewer and ignores the template previewer.
        /// </summary>
        public SalesInvoicesPreviewer(IGridWidget widget, IGridPreviewer gridPreviewer, ITemplatePreviewer templatePreviewer)
            : base(widget, gridPreviewer, templatePreviewer)
        {
        }

        protected override string WidgetUserSettingsKey { get { return "SalesInvoicesWidgetUserSettingsKey"; } }

        protected override Constants.Info ObjectInfo
        {
            get { return Constants.Sales.Objects.Invoice; }
        }

    }
}
