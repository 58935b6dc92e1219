/*
 * Configures the shared activities preview for the task group. It gives the preview its own
 * settings key and template code, plus an extra selected column for the assigning person. It adds
 * no extra join. It appends due date, status, assignee and team columns and filters to the lists
 * the base class passes in.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Preview.Activity;
using Nortavex.Previews;
using Nortavex.Previews.Previewer;
using Nortavex.Previews.Previewer.ListOfItems.Grid;
using Nortavex.Previews.Models;

namespace Nortavex.Business.Preview.Activity.PortalTask
{
	public class TasksPreviewer : ActivitiesPreviewer
	{
		/// <summary>
		/// Translated in InitViewFilters to caption the date filter on Activity_DateStart, not a
		/// column named after this key.
		/// </summary>
		readonly string DateStartColumnFilterCaptionKey = "Due";
		public TasksPreviewer(IActivitiesWidget widget, IGridPreviewer gridPreviewer, ITemplatePreviewer templatePreviewer) : base(widget, gridPreviewer, templatePreviewer)
		{
		}

		protected override string WidgetUserSettingsKey { get { return "TasksWidgetUserSettingsKey"; } }

		protected override string ActivitiesPreviewTemplateCode { get { return "ActivityDetails"; } }

		protected override Constants.Info ObjectInfo { get { return Constants.Activities.Groups.Tasks; } }

		/// <summary>
		/// Starts with a comma because it is appended to an existing select list. It relies on the
		/// table alias a being in scope where the fragment is inserted.
		/// </summary>
		protected override string SelectSqlExpression { get { return ", a.[Activity_AssignedFrom_Personnel_ID]"; } }

		/// <summary>
		/// An empty string adds no join clause.
		/// </summary>
		protected override string JoinSqlExpression { get { return string.Empty; } }

		/// <summary>
		/// Appends four columns to the given list and keeps any entries already in it. Three of
		/// them use the Medium cache format for looked-up display values.
		/// </summary>
		protected override void InitViewColumns(List<ViewColumnInfo> columns)
		{
			columns.AddRange(new ViewColumnInfo[] {
				new ViewColumnInfo{FieldName="Activity_DateEnd",CaptionKey="Activity_DateEnd"},
				new ViewColumnInfo{FieldName="Activity_Status_Dimension_ID",CaptionKey="Activity_Status_Dimension_ID",CacheFormatInfo="Medium"},
				new ViewColumnInfo{FieldName="Activity_AssignedTo_Personnel_ID",CaptionKey="Activity_AssignedTo_Personnel_ID",CacheFormatInfo="Medium"},
				new ViewColumnInfo{FieldName="Activity_AssignedTo_Team_ID",CaptionKey="Activity_AssignedTo_Team_ID",CacheFormatInfo="Medium"} });
		}

		/// <summary>
		/// Adds two groups of filters in turn: a date-only filter on the start date and a status
		/// dictionary filter, then browse filters for the assigned employee and the assigned team.
		/// </summary>
		protected override void InitViewFilters(List<ViewGridColumnFilterInfo> filters)
		{
			filters.AddRange(new ViewGridColumnFilterInfo[]
			{
				new ViewGridColumnDateFilterInfo
				{
					FieldName = "Activity_DateStart",
					WithTime=false,
					FilterFormCaption = DataProvider.Portal.Translation.GetTranslationText(DateStartColumnFilterCaptionKey),
					Options=default(Controls.ListOfItems.Grid.DateFilterOptions)
				},
				new ViewGridColumnDictionaryFilterInfo
				{
					FieldName = "Activity_Status_Dimension_ID",
					BusinessObjectGuid = Constants.Activities.Objects.TaskStatus.Guid
				}
			});

			filters.AddRange(new ViewGridColumnFilterInfo[]
			{
				new ViewGridColumnBrowseFilterInfo{FieldName="Activity_AssignedTo_Personnel_ID",BusinessObjectGuid=Constants.Organization.Groups.Employees.Guid},
				new ViewGridColumnBrowseFilterInfo
				{
					FieldName = "Activity_AssignedTo_Team_ID",
					BusinessObjectGuid = Constants.Organization.Objects.Team.Guid
				}
			});
		}
	}
}
