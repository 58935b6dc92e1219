/*
 * Configures the opportunity grid on top of the shared project grid. It limits the query to the
 * Opportunity business object and appends probability, volume, executing person and status columns
 * to the base lists, plus two amount filters. The base GetGridInfo builds its own columns and
 * filters first and then calls these overrides, so the additions come after the base entries.
 */
using System.Collections.Generic;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.Preview.CRM
{
	public class OpportunitiesPreviewer : ProjectsBasePreviewer
	{
		public OpportunitiesPreviewer(Controls.Preview.Activity.IGridWidget widget,
			Previews.Previewer.ListOfItems.Grid.IGridPreviewer gridPreviewer, Previews.Previewer.ITemplatePreviewer templatePreviewer)
			: base(widget, gridPreviewer, templatePreviewer)
		{
		}

		protected override string WidgetUserSettingsKey => "OpportunitiesWidgetUserSettingsKey";

		protected override Constants.Info ObjectInfo => Constants.Projects.Objects.Opportunity;

		/// <summary>
		/// Every field added here must also be among the columns the base GetSQL selects; that list
		/// covers all four. Probability uses n0, so 75.4 shows as 75, while volume keeps two
		/// decimals.
		/// </summary>
		protected override void InitViewColumns(List<Previews.Models.ViewColumnInfo> columns)
		{
			base.InitViewColumns(columns);
			columns.AddRange(new[]
			{
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Project_BudgetProbability",
					CaptionKey = "*Probability",
					DisplayFormat = new Previews.Models.DisplayFormatInfo
					{
						FormatTypeName = "Numeric",
						FormatString = "n0"
					}
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Project_BudgetSalesCC",
					CaptionKey = "MyOpportunityTable.Volume",
					DisplayFormat = new Previews.Models.DisplayFormatInfo
					{
						FormatTypeName = "Numeric",
						FormatString = "n2"
					}
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Project_Execution_Personnel_ID",
					CaptionKey = "Project_Execution_Personnel_ID",
					IsHyperLink = true,
					CacheFormatInfo = "Medium"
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
		/// Amount filters cover only the two numeric columns. Their captions go through the
		/// translation service each time the grid info is built, not once per instance.
		/// </summary>
		protected override void InitViewFilters(List<Previews.Models.ViewGridColumnFilterInfo> filters)
		{
			base.InitViewFilters(filters);
			filters.AddRange(new[]
			{
				new Previews.Models.ViewGridColumnAmountFilterInfo
				{
					FieldName = "Project_BudgetProbability",
					FilterFormCaption = DataProvider.Portal.Translation.GetTranslationText("Probability")
				},
				new Previews.Models.ViewGridColumnAmountFilterInfo()
				{
					FieldName = "Project_BudgetSalesCC",
					FilterFormCaption = DataProvider.Portal.Translation.GetTranslationText("MyOpportunityTable.Volume")
				}
			});
		}
	}
}
