/*
 * Configures the general project grid. It restricts the shared project query to the Project
 * business object and appends the executing person, four budget amounts, currency and status after
 * the base columns. It adds no filters of its own, so the grid offers only the flag, priority,
 * status and date filters defined in the base class.
 */
using System.Collections.Generic;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.Preview.CRM
{
    public class ProjectsPreviewer : ProjectsBasePreviewer
    {
        public ProjectsPreviewer(Controls.Preview.Activity.IGridWidget widget,
            Previews.Previewer.ListOfItems.Grid.IGridPreviewer gridPreviewer,
            Previews.Previewer.ITemplatePreviewer templatePreviewer)
            : base(widget, gridPreviewer, templatePreviewer)
        {
        }

        protected override string WidgetUserSettingsKey => "ProjectsWidgetUserSettingsKey";

        /// <summary>
        /// Changing this object changes which BOIDs the base GetSQL accepts and the item type guid
        /// that the context menu receives.
        /// </summary>
        protected override Constants.Info ObjectInfo => Constants.Projects.Objects.Project;

        /// <summary>
        /// All four budget columns use n2, so 1234.5 displays as 1,234.50 under an English culture.
        /// The n2 format carries no currency symbol, which is why currency appears as its own
        /// column with the Short cache format.
        /// </summary>
        protected override void InitViewColumns(List<Previews.Models.ViewColumnInfo> columns)
        {
            base.InitViewColumns(columns);
            columns.AddRange(new[]
            {
                new Previews.Models.ViewColumnInfo
                {
                    // Marked as a hyperlink. Its click is handled by the base class action, which
                    // opens the id stored in this field.
                    FieldName = "Project_Execution_Personnel_ID",
                    CaptionKey = "Project_Execution_Personnel_ID",
                    IsHyperLink = true,
                    CacheFormatInfo = "Medium"
                },
                new Previews.Models.ViewColumnInfo
                {
                    FieldName = "Project_Budget",
                    CaptionKey = "Project_Budget",
                    DisplayFormat = new Previews.Models.DisplayFormatInfo
                    {
                        FormatTypeName = "Numeric",
                        FormatString = "n2"
                    }
                }, new Previews.Models.ViewColumnInfo
                {
                    FieldName = "Project_BudgetInternal",
                    CaptionKey = "Project_BudgetInternal",
                    DisplayFormat = new Previews.Models.DisplayFormatInfo
                    {
                        FormatTypeName = "Numeric",
                        FormatString = "n2"
                    }
                },
                new Previews.Models.ViewColumnInfo
                {
                    FieldName = "Project_BudgetSales",
                    CaptionKey = "Project_BudgetSales",
                    DisplayFormat = new Previews.Models.DisplayFormatInfo
                    {
                        FormatTypeName = "Numeric",
                        FormatString = "n2"
                    }
                },
                new Previews.Models.ViewColumnInfo
                {
                    FieldName = "Project_BudgetPurchase",
                    CaptionKey = "Project_BudgetPurchase",
                    DisplayFormat = new Previews.Models.DisplayFormatInfo
                    {
                        FormatTypeName = "Numeric",
                        FormatString = "n2"
                    }
                },
                new Previews.Models.ViewColumnInfo
                {
                    FieldName = "Project_Currency_ID",
                    CaptionKey = "Project_Currency_ID",
                    CacheFormatInfo = "Short"
                },
                new Previews.Models.ViewColumnInfo
                {
                    FieldName = "Project_Status_Dimension_ID",
                    CaptionKey = "Project_Status_Dimension_ID",
                    CacheFormatInfo = "Medium"
                }
            });
        }

        /// <summary>
        /// Only defers to the empty base hook. This grid therefore has no amount filters on its
        /// budget columns, unlike the opportunity grid's probability and volume filters.
        /// </summary>
        protected override void InitViewFilters(List<Previews.Models.ViewGridColumnFilterInfo> filters)
        {
            base.InitViewFilters(filters);
        }
    }
}
