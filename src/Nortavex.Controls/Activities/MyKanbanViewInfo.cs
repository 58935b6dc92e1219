using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using Nortavex.ObjectModel;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;

namespace Nortavex.Controls.Activities
{
    /// <summary>
    /// Everything the kanban control needs from its host: data and action callbacks, texts, images
    /// and colours. Unassigned callbacks are null.
    /// </summary>
    public class MyKanbanViewInfo
    {
        /// <summary>
        /// Raised by RefreshData; the control subscribes to reload its data.
        /// </summary>
        internal event Action RefreshDataEvent;
        /// <summary>
        /// Event to call when user clicks on item (card).
        /// </summary>
        public Func<IInteractive, ItemUniqueId, System.Threading.Tasks.Task> ItemClickFunc = null;

        /// <summary>
        /// Event to call when user changes item status.
        /// </summary>
        public Func<IInteractive, ItemUniqueId, long, System.Threading.Tasks.Task> ItemStatusChangeFunc = null;
        /// <summary>
        /// Event to check the permissions func.
        /// </summary>
        public Func<IInteractive,ItemUniqueId,string> CheckPermissionsByItemUniqueIdFunc = null;
        /// <summary>
        /// Event to get data for the specific control
        /// </summary>
        public Func<IInteractive, List<KanbanGroupInfo>, string, string, Task<List<MyKanbanActivityItemInfo>>> GetViewData = null;
        /// <summary>
        /// It creates and gets an item business object.
        /// </summary>
        public Func<IInteractive, string, Task<BusinessItem>> CreateAndGetItemFunc = null;
        /// <summary>
        /// It creates and shows an item business object.
        /// </summary>
        public Func<IInteractive, string, Task> CreateAndShowItemFunc = null;
        /// <summary>
        /// It opens an item business object.
        /// </summary>
        public Func<IInteractive, ItemUniqueId, Task> OpenItemFunc = null;
        /// <summary>
        /// Event get kanban groups
        /// </summary>
        public Func<IInteractive, Task<IEnumerable<KanbanGroupInfo>>> GetKanbanGroupsFunc = null;
        /// <summary>
        /// Event get actions info
        /// </summary>
        public Func<IInteractive, ItemUniqueId, ActionsObjectInfo> GetActionsObjectInfoFunc = null;
        public Func<IInteractive,string , BusinessObjectGroupInfo> GetBusinessGroupObjectInfoFunc = null;
        public Func<IInteractive, string, Task<bool>> IsSolutionDeveloperFunc = null;
        public Func<IInteractive, string, Task<bool>> BusinessObjectInfoExistsFunc = null;
        public Func<IInteractive, string, Task<bool>> BusinessObjectInfoGroupExistsFunc = null;
       
        public Func<IInteractive, string, BusinessObjectInfo> GetBusinessObjectInfoFunc = null;
        public Func<IInteractive, string, ItemPermission, BusinessObjectInfo, bool> UserHasPermissionFunc = null;
        
        public Func<string, long, Task> AddNewFunc = null;


        public Func<IInteractive, string, long, ActionCallerInfo,Task> InvokeAction = null;

        /// <summary>
        /// Asks the control to refresh its data.
        /// </summary>
        public void RefreshData()
        {
            // Does nothing when no control has subscribed.
            RefreshDataEvent?.Invoke();
        }

        /// <summary>
        /// Text for the 'Show more' button.
        /// </summary>
        public string ShowMoreButtonCaption { get; set; } = null;
        /// <summary>
        /// Text to show for singe card (for example " card").
        /// </summary>
        public string CardsOneText { get; set; } = " card";
        /// <summary>
        /// Text to show for multiple cards (for example " cards").
        /// </summary>
        public string CardsManyText { get; set; } = " cards";
        /// <summary>
        /// Image to show for attachment information.
        /// </summary>
        public Image AttachmentImage { get; set; } = null;
        /// <summary>
        /// Image to show for activity information.
        /// </summary>
        public Image ActivitiesImage { get; set; } = null;
        /// <summary>
        /// Image to show for commented information.
        /// </summary>
        public Image ComentedImage { get; set; } = null;
        /// <summary>
        /// Color to use for Task status.
        /// </summary>
        public Color TaskColor { get; set; } = Color.FromArgb(238, 60, 59);
        /// <summary>
        /// Color to use for Call status.
        /// </summary>
        public Color CallColor { get; set; } = Color.FromArgb(9, 100, 176);
        /// <summary>
        /// Caption for Subject top info in card
        /// </summary>
        public string ColumnCaptionForSubject { get; set; } = null;
        /// <summary>
        /// Caption for Start bottom info in card
        /// </summary>
        public string ColumnCaptionForStart { get; set; } = null;
        public string ColumnCaptionForEnd { get; set; } = null;
        /// <summary>
        /// Possibility to have multiple instances of control on form - identifier.
        /// </summary>
        public string ControlName { get; set; } = null;

        public string TaskGuid { get; set; } = null;
        public string CallGuid { get; set; } = null;
        public FormHost Host { get; set; } = null;
    }
}
