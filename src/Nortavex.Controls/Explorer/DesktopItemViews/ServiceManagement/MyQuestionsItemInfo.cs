/*
 * One question row: subject text, number of answers and date.
 */
using System;

namespace Nortavex.Controls.Explorer.DesktopItemViews.ServiceManagement
{
    public class MyQuestionsItemInfo : DesktopBaseItemInfo
    {
        public string Subject { get; set; }
        public int AnswersCount { get; set; }
        public DateTime Date { get; set; }
    }
}
