/*
 * A TitleListItem reference extended with a date and a read flag.
 */
using System;

namespace Nortavex.WS.Entities
{
    public class EmailTitleListItem : TitleListItem
    {
        public DateTime date;
        public bool isRead;
    }
}
