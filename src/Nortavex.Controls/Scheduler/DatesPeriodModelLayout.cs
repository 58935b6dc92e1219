/*
 * Settings read by the date-period dialog: captions for the interval ends, the presets and the
 * form title, the WithTime switch for date-time editing, and Options flags that pick which rows
 * appear.
 */
using DevExpress.XtraLayout;
using Nortavex.Controls.ListOfItems.Grid;

namespace Nortavex.Controls.Scheduler
{
    /// <summary>
    /// Макет для диалога выбра периода дат
    /// </summary>
    public class DatesPeriodModelLayout : ModalViewModelLayout
    {
	    public bool WithTime { get; set; }
		
	    public string BeginCaption { get; set; }

		public string EndCaption { get; set; }
		
		public string TodayCaption { get; set; }
		
		public string YesterdayCaption { get; set; }

		public string FormCaption { get; set; }
		
		public string TomorrowCaption { get; set; }
		
		public DateFilterOptions Options { get; set; }
    }
}
