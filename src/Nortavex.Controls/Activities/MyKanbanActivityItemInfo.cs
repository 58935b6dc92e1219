/*
 * Carries one activity card's data: item id, start and optional end time, status name and id,
 * subject, user avatar and name, attachment, comment and activity flags, and remarks.
 */
using Nortavex.ObjectModel;
using System;
using System.Drawing;

namespace Nortavex.Controls.Activities
{
    public class MyKanbanActivityItemInfo
    {
        public ItemUniqueId ItemId { get; set; }
        public DateTime Start { get; set; }
        public DateTime? End { get; set; }
        public string Status { get; set; }
        public long StatusId { get; set; }
        public string Subject { get; set; }
        public System.Drawing.Image UserAvatar { get; set; }
        public string UserName { get; set; }
        public bool HasAttachments { get; set; }
        public bool HasComments { get; set; }
        public bool HasActivity { get; set; }
        public string Remarks { get; set; }
    }

}
