/*
 * Gives the email activity explorer its search-grid behaviour, embedded-image lookup and folder
 * limits. When the search grid asks whether to hide an entry in its new-item list, every business
 * object except email and SMS is hidden. Embedded images come from a document linked to the
 * selected activity row, with the base implementation as the fallback. The folder count comes from
 * a registry setting, and the folder filter id is fixed at zero.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.IO.Compression;
using System.Linq;
using System.Runtime.CompilerServices;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using static OblaTec.BW2Browser.Controls.TreeGrid;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Forms;
using Control = OblaTec.BW2Browser.Forms.Control;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Activities;
using Nortavex.Business.Common;
using Nortavex.Common;
using Nortavex.Common.Payments;
using Nortavex.Controls;
using Nortavex.Controls.Activities;
using Nortavex.ObjectModel;
using CBoolean = System.Boolean;

namespace Nortavex.Business.Preview.Activity.Email
{
    public class Emails : CustomizablePreview, IItemFolders
    {
        /// <summary>
        /// GUIDs whose new-item entries stay visible in the search grid; every other business
        /// object is hidden by OnControlEvent.
        /// </summary>
        private readonly ICollection<string> guids = new string[]
            {Constants.Activities.Objects.Email.Guid, Constants.Activities.Objects.Sms.Guid};


        protected override void OnControlEvent( Control sender, ControlEventArg e )
        {
            // The base handler runs first for every sender; only the checks below are limited to
            // the search grid.
            base.OnControlEvent( sender, e );
            if ( !( sender.Name == "TreeGridSearchResult" ) )
                return;

            if ( !( e is QueryHideNewItemMember ) )
            {
                return;
            }
            QueryHideNewItemMember queryHideNewItemMember = ( QueryHideNewItemMember ) e;
            // Email or SMS: the event is left unhandled, so the default decision stands.
            if ( guids.Contains( queryHideNewItemMember.BusinessObjectInfo.GUID ) )
                return;


            // Marking the event handled with Show false removes this object type from the grid's
            // new-item list.
            queryHideNewItemMember.Handled = true;
            queryHideNewItemMember.Show = false;
        }

        public override Dictionary<string, byte[]> GetEmbeddedImages( string propertyName )
        {
            long id = SelectedItem.Id;
            // An id of 0 means no saved activity is selected, so there is no row to look up.
            if ( id == 0 )
            {
                return base.GetEmbeddedImages( propertyName );
            }

            string sql = $@"
SELECT Activity_EmbeddedPictures_Document_ID
FROM [dbo].[terpActivities]
WHERE [Activity_ID] = {id}";

            var table = GetTable( sql );
            // No matching activity row: fall back to the base images.
            if ( table.RowCount == 0 )
            {
                return base.GetEmbeddedImages( propertyName );
            }

            long documentId = Convert.ToInt64( table.GetValue( 0, 0 ) );
            // A zero document id means no embedded-pictures document is linked to the activity.
            if ( documentId == 0 )
            {
                return base.GetEmbeddedImages( propertyName );
            }

            return ActivityBase.LoadPictureAttachment( documentId );
        }

        public uint? GetMaxFolders()
        {
            // Negative values mean no limit and return null; for example -1 gives null, while 5
            // gives 5. The setting is read again for the conversion, so a negative value is never
            // passed to the unsigned conversion.
            if ( Convert.ToInt32( Constants.Activities.Registry.ExplorerEmailIdentifiersNumber.Value ) >= 0 )
            {
                return Convert.ToUInt32( Constants.Activities.Registry.ExplorerEmailIdentifiersNumber.Value );
            }

            return null;
        }

        public long GetFolderFilterId()
        {
            return 0;
        }
    }
}
