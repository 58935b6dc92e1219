/*
 * Date-entry dialog for a rental pause. On create it adds runtime start and end date properties.
 * The caller fills these and sets RentalInterval. On an OK click the dates are copied into
 * StartDate and EndDate and checked. DialogResult becomes OK only when the checks pass, so a
 * failed check leaves the dialog without an OK result.
 */
using System;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.Cache;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BusinessSuite;
using Nortavex;
using Nortavex.Business;
using static Nortavex.Business.Constants;
using static Nortavex.Business.Constants.CustomerServices.Dimensions;
using Nortavex.Business.CustomerServices;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Sales.Rental
{
    public class RentalPauseDialog : BusinessItem
    {
        public DateTime StartDate { get; private set; }
        public DateTime? EndDate { get; private set; }

        /// <summary>
        /// Must be set by the caller before OK is clicked. An empty interval makes CheckDates
        /// throw.
        /// </summary>
        public DateTimeInterval RentalInterval { get; set; }

        protected override void OnCreate()
        {
            base.OnCreate();

            // These property names are the ones the pause controller fills when it prefills the
            // dialog.
            Properties.Add("Runtime_DateStart", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, true, PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("Runtime_DateEnd", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, true, PropertyInfo.ContentType.ctNormal, 0);
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            if (string.Equals(sender.Name, "btnOk", StringComparison.InvariantCultureIgnoreCase)
                && string.Equals(e.Name, "Click", StringComparison.InvariantCultureIgnoreCase))
            {
                // The dates are copied on every OK click, so after a failed check they hold the
                // rejected values.
                StartDate = Properties["Runtime_DateStart"].ValueAsDateTime;
                EndDate = Properties["Runtime_DateEnd"].ValueAsNullableDateTime;

                if (CheckDates())
                    DialogResult = BW2DialogResult.OK;
            }
        }

        private bool CheckDates()
        {
            // Equal start and end dates are rejected. With no end date this check is skipped.
            if (EndDate != null && StartDate >= EndDate)
            {
                ShowInformation("ValidationRule_Activity_DateStartDateEnd");
                return false;
            }

            if (RentalInterval.IsEmpty)
            {
                // A missing interval throws instead of showing a message to the user.
                throw new InvalidOperationException("Cannot validate dates.Rental interval is not defined.");
            }
            // An empty end is replaced by the interval's end, so only the start is effectively
            // tested. A start before the rental interval's start fails Contains and shows the
            // message.
            if (!RentalInterval.Contains(new DateTimeInterval(StartDate, EndDate ?? RentalInterval.End)))
            {
                ShowInformation("RentalPauseShouldBeInRentalNoteRentalInterval");
                return false;
            }

            return true;
        }
    }
}
