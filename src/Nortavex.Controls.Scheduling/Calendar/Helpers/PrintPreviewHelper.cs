/*
 * Prepares the scheduler's print styles and shows a page setup dialog whose start and end date
 * pickers are limited to the range of loaded data. SetAvailableRange has to be called before Show,
 * or both limits keep zero ticks. Show resets the styles, builds the form, hides the resources tab
 * and the button for defining new styles by reflecting on private fields, applies the date limits,
 * and shows the form modally. A print style change in the form applies the limits again.
 */
using System;
using System.Drawing;
using System.Drawing.Design;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Customization;
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.Forms;
using DevExpress.XtraScheduler.Native;
using DevExpress.XtraScheduler.Printing;
using DevExpress.XtraTab;

namespace Nortavex.Controls.Calendar.Helpers
{
    public class PrintPreviewHelper
    {
        private readonly CustomSchedulerControl schedulerControl;

        public PrintPreviewHelper(CustomSchedulerControl schedulerControl)
        {
            this.schedulerControl = schedulerControl;
        }
        
        /// <summary>
        /// Label put in front of the range text in the form; a null value leaves only ": " and the
        /// dates.
        /// </summary>
        public string RangeRestrictionText { get; set; }
        /// <summary>
        /// new DateTime(0000) is zero ticks, the earliest DateTime value; it stays so until
        /// SetAvailableRange runs.
        /// </summary>
        private DateTime loadedDataFrom = new DateTime(0000);
        private DateTime loadedDataTo = new DateTime(0000);
        private void InitPrintStyles()
        {
            // ToList takes a snapshot first, so styles can be deleted without changing the
            // collection that is being enumerated; only daily, weekly and monthly styles remain.
            foreach (SchedulerPrintStyle style in schedulerControl.PrintStyles.Where(x => x.Kind != SchedulerPrintStyleKind.Daily
                && x.Kind != SchedulerPrintStyleKind.Monthly
                && x.Kind != SchedulerPrintStyleKind.Weekly).ToList())
            {
                schedulerControl.PrintStyles.DeleteStyle(style);
            }

            using (var fontFamily = new FontFamily("Arial"))
            using (var font = new Font(fontFamily, 12, FontStyle.Regular, GraphicsUnit.Point))
            using (var fontApps = new Font(fontFamily, 10, FontStyle.Regular, GraphicsUnit.Point))
            {
                foreach (SchedulerPrintStyle style in schedulerControl.PrintStyles)
                {
                    // Each style gets a clone, because the original fonts are disposed when the
                    // using block ends.
                    style.HeadingsFont = font.Clone() as Font;
                    style.AppointmentFont = fontApps.Clone() as Font;
                }
            }
            // 100 / 2.54 = 39.37, rounded to 39 hundredths of an inch on each of the four margins.
            int margin = (int)Math.Round(100 / 2.54); // 1 cm in hundredths of an inch

            foreach (SchedulerPrintStyle style in schedulerControl.PrintStyles)
            {
                style.PageSettings.Margins.Top = margin;
                style.PageSettings.Margins.Bottom = margin;
                style.PageSettings.Margins.Left = margin;
                style.PageSettings.Margins.Right = margin;
            }

            var dailyPrintStyle = schedulerControl.PrintStyles[SchedulerPrintStyleKind.Daily] as DailyPrintStyle;
            // Daily and weekly prints cover 06:00 to 19:00; the monthly style keeps its own
            // setting.
            var workWithInterval = new WorkTimeInterval(TimeSpan.FromHours(6), TimeSpan.FromHours(19));
            if (dailyPrintStyle != null)
                dailyPrintStyle.PrintTime = workWithInterval;

            var weeklyPrintStyle = schedulerControl.PrintStyles[SchedulerPrintStyleKind.Weekly] as WeeklyPrintStyle;
            if (weeklyPrintStyle != null)
                weeklyPrintStyle.PrintTime = workWithInterval;
        }

        public void Show()
        {
            InitPrintStyles();
            // Both the registrator and the form are disposed once the modal form closes.
            using (ModalFormShowingRegistrator modalFormShowingRegistrator = new ModalFormShowingRegistrator(schedulerControl))
            {
                using (CustomPageSetupForm pageSetupForm = new CustomPageSetupForm(schedulerControl))
                {
                    // The handler is attached before the form is shown, so style changes made in
                    // the dialog apply the limits again.
                    pageSetupForm.OnPrintStyleChanged += PageSetupForm_OnPrintStyleChanged;
                    HideResourcesTab(pageSetupForm);
                    HideStyleControls(pageSetupForm);
                    ProcessDateRestriction(pageSetupForm);
                    modalFormShowingRegistrator.ShowForm(pageSetupForm, schedulerControl, null);
                }
            }
        }

        void PageSetupForm_OnPrintStyleChanged(object sender, EventArgs e)
        {
            // The sender is a control inside the form, so the form is found by walking up its
            // parents; a sender that is not a Control gives null, and nothing happens.
            ProcessDateRestriction(GetControlForm(sender as Control));
        }

        DevExpress.XtraEditors.XtraForm GetControlForm(Control control)
        {
            // Stops at the first XtraForm ancestor, which can be the control itself; it returns
            // null when there is none.
            while (control != null && !(control is DevExpress.XtraEditors.XtraForm))
                control = control.Parent;
            return control as XtraForm;
        }

        void ProcessDateRestriction(XtraForm pageSetupForm)
        {
            if (pageSetupForm == null)
                return;

            SetDateRestrictions(pageSetupForm);
        }

        private void SetDateRestrictions(XtraForm pageSetupForm)
        {
           // Find with true searches nested controls as well, and only DateEdit matches are
           // limited.
           foreach (var x in pageSetupForm.Controls.Find("edtStart", true).Where(x => x is DateEdit).Cast<DateEdit>())
           {
               x.Properties.MinValue = loadedDataFrom;
               x.Properties.MaxValue = loadedDataTo;
           }
            foreach (var x in pageSetupForm.Controls.Find("edtEnd", true).Where(x => x is DateEdit).Cast<DateEdit>())
            {
                x.Properties.MinValue = loadedDataFrom;
                x.Properties.MaxValue = loadedDataTo;
            }

            // The range text shows loadedDataTo, which is one day after the end passed to
            // SetAvailableRange.
            pageSetupForm.HtmlText = RangeRestrictionText + ": " + loadedDataFrom.Date.ToShortDateString() + " - " + loadedDataTo.Date.ToShortDateString();
        }
       
        private static void HideControl(PageSetupFormatTabControl pageSetupFormatTabControl, string controlName)
        {
            // Reads a private instance field by name; if its value is not a Control, nothing is
            // hidden.
            var control = pageSetupFormatTabControl.GetType().GetField(controlName,
                BindingFlags.NonPublic | BindingFlags.Instance).GetValue(pageSetupFormatTabControl) as Control;
            if (control != null)
            {
                control.Visible = false;
            }
        }

        private static void HideResourcesTab(PageSetupForm pageSetupForm)
        {
            FieldInfo fieldInfo = pageSetupForm.GetType().GetField("xtraTabControl", BindingFlags.NonPublic | BindingFlags.Instance);
            // Each lookup that fails returns silently, so the form is shown with the tab still
            // present.
            if (fieldInfo == null)
            {
                return;
            }
            var xtraTabControl = fieldInfo.GetValue(pageSetupForm) as XtraTabControl;
            if (xtraTabControl == null)
            {
                return;
            }
            var xtraTabPage = xtraTabControl.TabPages.FirstOrDefault(x => x.Name == "tabPageResources");
            if (xtraTabPage != null)
            {
                xtraTabPage.Visible = false;
                // The page is hidden and also taken out of the tab collection.
                xtraTabControl.TabPages.Remove(xtraTabPage);
            }
        }

        private static void HideStyleControls(PageSetupForm pageSetupForm)
        {
            FieldInfo fieldInfo = pageSetupForm.GetType().GetField("tabFormatControl", BindingFlags.NonPublic | BindingFlags.Instance);
            if (fieldInfo == null)
            {
                return;
            }
            var pageSetupFormatTabControl = fieldInfo.GetValue(pageSetupForm) as PageSetupFormatTabControl;
            if (pageSetupFormatTabControl == null)
            {
                return;
            }
            // Hides the button that defines new print styles, so only the three kept styles can be
            // used.
            HideControl(pageSetupFormatTabControl, "btnDefineNewStyles");
        }
        internal void SetAvailableRange(DateTime availableDataFrom, DateTime availableDataTo)
        {
            this.loadedDataFrom = availableDataFrom;
            // The end is moved one day on: an end of 00:00 on some day allows dates up to 00:00 on
            // the next day.
            this.loadedDataTo = availableDataTo.AddDays(1);
        }
    }
}
