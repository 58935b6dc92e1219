/*
 * Configures the email activities list widget on top of the shared activities previewer. It
 * supplies the settings key, the detail template code and the email object info. It adds the From,
 * Folder and To columns to the base query, shows From and To as grid columns, renames the
 * start-date caption and adds a date-only filter on the start date.
 */
using Nortavex.Controls.Preview.Activity;
using Nortavex.ObjectModel;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer.ListOfItems.Grid;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Global;
using Constants = Nortavex.Business.Constants;
using static OblaTec.BW2Browser.BusinessObjects.ObjectActions;
using Nortavex.Previews.Previewer;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.Preview.Activity.Email
{
    public class EmailsPreviewer : ActivitiesPreviewer
    {
        /// <summary>
        /// Translation key for the caption of the start-date filter form.
        /// </summary>
        private readonly string DateStartColumnFilterCaptionKey = "CreatedReceived";
        
        public EmailsPreviewer( IActivitiesWidget widget, IGridPreviewer gridPreviewer, ITemplatePreviewer templatePreviewer ) : base( widget, gridPreviewer, templatePreviewer )
        {
        }

        protected override string WidgetUserSettingsKey => "EmailsWidgetUserSettingsKey";
        protected override string ActivitiesPreviewTemplateCode => "EmailDetails";

        protected override Constants.Info ObjectInfo =>
            Nortavex.Business.Constants.Activities.Objects.Email;

        /// <summary>
        /// Starts with a comma, so it can only be appended to an existing select list that uses the
        /// alias a; the folder column is selected here but gets no grid column below.
        /// </summary>
        protected override string SelectSqlExpression => @"
	, a.[Activity_From]
	, a.[Activity_Folder_Dimension_ID]
	, a.[Activity_To]";

        /// <summary>
        /// Empty, so the base query gets no extra joins.
        /// </summary>
        protected override string JoinSqlExpression => string.Empty;
        
        protected override void InitViewColumns( List<ViewColumnInfo> columns )
        {
            ViewColumnInfo[] newColumns =
            {
                new ViewColumnInfo
                {
                    FieldName = Constants.Activities.Fields.Activity_From,
                    CaptionKey = Constants.Activities.Fields.Activity_From,
                },
                new ViewColumnInfo
                {
                    FieldName = Constants.Activities.Fields.Activity_To,
                    CaptionKey = Constants.Activities.Fields.Activity_To,
                },
            };
            // ToDictionary throws on duplicate field names, and the indexer below throws if the
            // base columns do not include Activity_DateStart.
            var viewColumnInfoDictionary = columns.ToDictionary( i => i.FieldName );
            viewColumnInfoDictionary[Constants.Activities.Fields.Activity_DateStart].CaptionKey = "*Date";
            // Requires at least six base columns; with fewer, InsertRange throws
            // ArgumentOutOfRangeException. From and To land at positions 6 and 7, before the
            // remaining base columns.
            columns.InsertRange( 6, newColumns );
        }

        protected override void InitViewFilters( List<ViewGridColumnFilterInfo> filters )
        {
            // WithTime false makes the start-date filter work on dates only.
            filters.Add(
                new ViewGridColumnDateFilterInfo
                {
                    FieldName = Constants.Activities.Fields.Activity_DateStart,
                    WithTime = false,
                    FilterFormCaption = DataProvider.Portal.Translation.GetTranslationText(DateStartColumnFilterCaptionKey),
                } );
        }
    }
}
