/*
 * Builds the grid description shared by project-like widgets: fixed columns and filters, SQL
 * limited to the business object ids of ObjectInfo, single-click open actions and the context-menu
 * identity. GetGridInfo fills the base column list and passes it to the virtual InitViewColumns so
 * a subclass can append to it. It does the same with filters through InitViewFilters, then wraps
 * both with the SQL from GetSQL. Subclasses supply ObjectInfo and the settings key. The strings
 * returned by the id and BOID overrides are repeated as literals in GetGridInfo and must stay
 * equal to them.
 */
using System.Collections.Generic;
using Nortavex.BW2Client.Extensions;

using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.Preview.CRM
{
	public abstract class ProjectsBasePreviewer : GridPreviewerBase
	{
		/// <summary>
		/// Assigns the widget and grid previewer to the inherited properties.
		/// </summary>
		public ProjectsBasePreviewer(Controls.Preview.Activity.IGridWidget widget, Previews.Previewer.ListOfItems.Grid.IGridPreviewer gridPreviewer,
			Previews.Previewer.ITemplatePreviewer templatePreviewer)
		{
			Widget = widget;
			GridPreviewer = gridPreviewer;
		}

		#region Contracts

		protected override string ItemIdFieldName => "Project_ID";

		protected override string ItemBoidFieldName => "Project_BOID";

		/// <summary>
		/// Hook for appending columns after the base ones; the base version adds nothing. The list
		/// passed in is the same instance later placed into the grid info, so items added to it
		/// take effect directly.
		/// </summary>
		protected virtual void InitViewColumns(List<Previews.Models.ViewColumnInfo> columns)
		{
		}

		protected virtual void InitViewFilters(List<Previews.Models.ViewGridColumnFilterInfo> filters)
		{
		}

		#endregion

		protected override Previews.Models.ViewGridInfo GetGridInfo()
		{
			var columns = new List<Previews.Models.ViewColumnInfo>
			{
				new Previews.Models.ViewColumnInfo
				{
					// Priority and flag show a picture header instead of a text caption. Equal
					// MinWidth and MaxWidth fix them at a width of 27.
					FieldName = "Project_Priority_Dimension_ID",
					CaptionPictureName = "table_columnheader_priority",
					CacheFormatInfo = "picturename",
					MinWidth = 27,
					MaxWidth = 27
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Project_Flag_Dimension_ID",
					CaptionPictureName = "table_columnheader_flag",
					CacheFormatInfo = "picturename",
					MinWidth = 27,
					MaxWidth = 27
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Project_Code",
					CaptionKey = "*_Code",
					IsHyperLink = true
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Project_DateStart",
					CaptionKey = "*StartDate",
					DisplayFormat = new Previews.Models.DisplayFormatInfo
					{
						FormatString = "d",
						FormatTypeName = "DateTime"
					}
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Project_DateEnd",
					CaptionKey = "*DateEnd",
					DisplayFormat = new Previews.Models.DisplayFormatInfo
					{
						FormatString = "d",
						FormatTypeName = "DateTime"
					}
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Project_Name",
					CaptionKey = "*_Name"
				}
			};
			// Runs after the six base columns are in the list, so subclass columns always follow
			// Project_Name in list order.
			InitViewColumns(columns);

			// Фильтры (можно включать и выключать) 
			var filters = new List<Previews.Models.ViewGridColumnFilterInfo>
			{
				new Previews.Models.ViewGridColumnDictionaryFilterInfo
				{
					// Each dictionary filter is tied to a business object guid. The status filter
					// sits in the base list even though the status column comes from the
					// subclasses; both subclasses shown here add it.
					FieldName = "Project_Flag_Dimension_ID",
					BusinessObjectGuid = Constants.Common.Objects.Flag.Guid
				},
				new Previews.Models.ViewGridColumnDictionaryFilterInfo
				{
					FieldName = "Project_Priority_Dimension_ID",
					BusinessObjectGuid = Constants.Common.Objects.Priority.Guid,
				},
				new Previews.Models.ViewGridColumnDictionaryFilterInfo
				{
					FieldName = "Project_Status_Dimension_ID",
					BusinessObjectGuid = Constants.Projects.Objects.ProjectStatus.Guid
				},
				new Previews.Models.ViewGridColumnDateFilterInfo
				{
					FieldName = "Project_DateStart",
					WithTime = false,
					FilterFormCaption = DataProvider.Portal.Translation.GetTranslationText("Project_DateStart")
				},
				new Previews.Models.ViewGridColumnDateFilterInfo
				{
					FieldName = "Project_DateEnd",
					WithTime = false,
					FilterFormCaption = DataProvider.Portal.Translation.GetTranslationText("Project_DateEnd")
				},
			};
			// Same hook pattern as the columns: subclass filters are appended after the two date
			// filters.
			InitViewFilters(filters);

			// Every field named below must be returned by the query. Project_ID serves both as row
			// key and as the id opened from the code cell.
			return new Previews.Models.ViewGridInfo
			{
				SQL = GetSQL(),
				Columns = columns,
				RowKeyFieldName = "Project_ID",
				IsMultiSelection = true,
				// Необходимо указать информацию, чтобы определить объект в контекстном меню
				MenuActions = new Previews.Models.MenuActionsInfo
				{
					// Без этого данные в таблице будут обновлены, но контекстные меню будут содержать данные, которые были получены при первой загрузке виджета
					ItemBoidFieldName = "Project_BOID",
					ItemIdFieldName = "Project_ID",
					ItemTypeGuid = ObjectInfo.Guid
				},
				Actions = new List<Previews.Models.ActionInfo>
				{
					new Previews.Models.OpenItemActionInfo
					{
						// Both actions fire on a single click in the named cell. The second opens
						// the record whose id is held in Project_Execution_Personnel_ID, a column
						// that the subclasses add rather than this list.
						EventName = "RowCellClickAction",
						EventFieldName = "Project_Code",
						Clicks = 1,
						OpenItemIdFieldName = "Project_ID"
					},
					new Previews.Models.OpenItemActionInfo
					{
						EventName = "RowCellClickAction",
						EventFieldName = "Project_Execution_Personnel_ID",
						Clicks = 1,
						OpenItemIdFieldName = "Project_Execution_Personnel_ID"
					},
				},
				Filters = filters,
				// Столбцы, по которым разрешена сортировка
				SortableFieldNames = new List<string>
				{
					"Project_Name",
					"Project_DateStart",
					"Project_DateEnd"
				}
			};
		}

		/// <summary>
		/// Builds the SELECT, FROM and WHERE sections separately. The WHERE restricts Project_BOID
		/// to the ids of ObjectInfo and then ANDs in the layout's link condition.
		/// </summary>
		private Previews.Models.CustomSQLInfo GetSQL()
		{
			// A group info contributes all its member ids, and any other info just its own Id.
			// With member ids 12 and 15, the WHERE reads Project_BOID IN (12, 15).
			var staffId = (ObjectInfo is Constants.BusinessObjectGroupInfo
				? (ObjectInfo as Constants.BusinessObjectGroupInfo).MemberIds
				: new[] {ObjectInfo.Id});

			// The SELECT lists the budget, currency, status and probability columns for every
			// subclass, so a new subclass column needs its field here too. FromSQLSection is
			// verbatim but not interpolated, so its braces and template name reach the SQL text
			// exactly as written.
			return new Previews.Models.CustomSQLInfo
			{
				SelectSQLSection = $@"
SELECT TOP (@TopItemCount)
      Project_ID
    , Project_BOID
    , Project_Priority_Dimension_ID
    , Project_Flag_Dimension_ID
    , Project_DateStart
    , Project_DateEnd
    , Project_Code
    , Project_Name
    , Project_Execution_Personnel_ID
    , Project_Budget
    , Project_BudgetInternal
    , Project_BudgetSales
    , Project_BudgetPurchase
    , Project_Currency_ID
    , Project_Status_Dimension_ID
    , Project_BudgetProbability
    , Project_BudgetSalesCC
    , ProjectManagement_IsManager",
				FromSQLSection = @"
FROM dbo.terpProjects
[{SQLTemplate.Projects.JoinProjectManagement}] ON viewProjectManager.ProjectManagement_Project_ID=Project_ID",
				WhereSQLSection = $@"
WHERE 
	Project_BOID IN ({string.Join(", ", staffId)})
	AND {Layout.LinkCondition}"
			};
		}
	}
}
