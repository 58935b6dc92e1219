/*
 * A TitleListItem reference extended with a non-nullable start time and a read flag.
 */
using System;

namespace Nortavex.WS.Entities
{
    public class TaskTitleListItem : TitleListItem
    {
        public DateTime start;
        public bool isRead;
    }
}
