/*
 * Specializes the activity grid preview for appointments. It supplies the settings key, detail
 * template code and object info the base previewer asks for. It widens the query with recurrence
 * and invitation-status columns from the calendar table. It also appends end-date and assignee
 * columns, plus date and assignee filters, to the lists it is handed. Apart from the caption key
 * field, the overrides keep no state of their own.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Preview.Activity;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer;
using Nortavex.Previews.Previewer.ListOfItems.Grid;

namespace Nortavex.Business.Preview.Activity.Appointment
{
    public class AppointmentsPreviewer : ActivitiesPreviewer
    {
        /// <summary>
        /// Instance field initializers run before the base constructor. This key is therefore
        /// already set even if the base class calls InitViewFilters while it is being constructed.
        /// </summary>
        private readonly string DateStartColumnFilterCaptionKey = Constants.Common.Objects.Due.Key;

        public AppointmentsPreviewer(IActivitiesWidget widget, IGridPreviewer gridPreviewer, ITemplatePreviewer templatePreviewer)
            : base(widget, gridPreviewer, templatePreviewer)
        {
        }

        protected override string WidgetUserSettingsKey
        {
            get { return Constants.Activities.Appointments.WidgetUserSettingsKey; }
        }

        protected override string ActivitiesPreviewTemplateCode
        {
            get { return Constants.Activities.Appointments.ActivityDetailsPreviewTemplateCode; }
        }

        protected override Constants.Info ObjectInfo
        {
            get { return Constants.Activities.Objects.Appointment; }
        }

        protected override string SelectSqlExpression
        {
            get
            {
                // The fragment starts with a comma, so it is only valid when placed after at least
                // one existing select column. The a. prefix requires the surrounding query to
                // alias the activities table as a.
                return
@"
        , a.[Activity_Recurrence_ID]
        , [CalendarActivity_InvitationStatus_Dimension_ID]";
            }
        }

        protected override string JoinSqlExpression
        {
            get
            {
                // A left outer join keeps appointments that have no calendar row. For those, the
                // invitation-status column comes back NULL instead of the appointment being
                // dropped.
                return
@" LEFT OUTER JOIN [twofCalendarActivities] ON [CalendarActivity_ID] = a.[Activity_ID]";
            }
        }

        protected override void InitViewColumns(List<ViewColumnInfo> columns)
        {
            // AddRange appends after any columns already in the list, so these three follow them
            // rather than replacing them.
            columns.AddRange(new[]
                                 {
                                     new ViewColumnInfo {FieldName = Constants.Activities.Fields.Activity_DateEnd, CaptionKey = Constants.Activities.Fields.Activity_DateEnd},
                                     new ViewColumnInfo {FieldName = Constants.Activities.Fields.Activity_AssignedTo_Personnel_ID, CaptionKey = Constants.Activities.Fields.Activity_AssignedTo_Personnel_ID, CacheFormatInfo = Constants.CacheFormats.Medium},
                                     new ViewColumnInfo {FieldName = Constants.Activities.Fields.Activity_AssignedTo_Team_ID, CaptionKey = Constants.Activities.Fields.Activity_AssignedTo_Team_ID, CacheFormatInfo = Constants.CacheFormats.Medium}
                                 });
        }

        protected override void InitViewFilters(List<ViewGridColumnFilterInfo> filters)
        {
            filters.AddRange(new ViewGridColumnFilterInfo[]
                                 {
                                     new ViewGridColumnDateFilterInfo
                                         {
                                             // The start-date filter compares by date only, since
                                             // WithTime is false. Its dialog caption is the
                                             // translated text for the Due key, resolved when the
                                             // filter list is built.
                                             FieldName = Constants.Activities.Fields.Activity_DateStart,
                                             WithTime = false,
                                             FilterFormCaption = DataProvider.Portal.Translation.GetTranslationText(DateStartColumnFilterCaptionKey)
                                         },
                                     new ViewGridColumnBrowseFilterInfo
                                         {
                                             FieldName = Constants.Activities.Fields.Activity_AssignedTo_Personnel_ID,
                                             BusinessObjectGuid = Constants.Organization.Groups.Employees.Guid
                                         },
                                     new ViewGridColumnBrowseFilterInfo
                                         {
                                             FieldName = Constants.Activities.Fields.Activity_AssignedTo_Team_ID,
                                             BusinessObjectGuid = Constants.Organization.Objects.Team.Guid
                                         },
                                 });
        }
    }
}
