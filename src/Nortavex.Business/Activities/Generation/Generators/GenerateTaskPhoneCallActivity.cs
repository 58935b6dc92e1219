/*
 * Shared generator for tasks and phone calls. On top of the base passes it sets the template
 * status and resolves subject and remarks through the placeholder service. It also computes start,
 * end and reminder dates from placeholder-capable date fields plus day delays and times of day.
 */
using OblaTec.BusinessSuite.Activities;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Activities.Generation.GenerationStates;
using Nortavex.Business.Activities.Generation.Templates;
using System;
using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.Activities.Generation.Generators
{
    /// <summary>
    /// Provides the logic to generate a communication record of type task or phonecall given a template and additional information about the generation context.
    /// </summary>
    public abstract class GenerateTaskPhoneCallActivity<TState, TActivity, TTemplate> : GenerateActivity<TState, TActivity, TTemplate>
        where TState : GenerationState
        where TActivity : ActivityBase
        where TTemplate : TaskPhoneCallTemplateBase
    {
        protected override void SetActivityProperties(TActivity bi, TState generationState, TTemplate template)
        {
            base.SetActivityProperties(bi, generationState, template);

            bi.Properties["Activity_Status_Dimension_ID"].Value = template.StatusDimensionId;
        }

        protected override void SetActivityProperties(TActivity bi, TState generationState, TTemplate template, IPlaceholderService placeholderService)
        {
            base.SetActivityProperties(bi, generationState, template, placeholderService);

            this.SetDates(template, bi, placeholderService);

            bi.Properties["Activity_Subject"].Value = placeholderService.ReplaceAsString(template.Subject);
            bi.Properties["Activity_Remarks"].Value = placeholderService.ReplaceAsString(template.Text);
        }

        /// <summary>
        /// The date fields are resolved through the service too, so a placeholder found only in
        /// DateStart or DateEnd must also trigger loading replacement data.
        /// </summary>
        protected override bool NeedReplacementData(TTemplate template, TActivity bi)
        {
            if (base.NeedReplacementData(template, bi))
            {
                return true;
            }

            return this.ContainsPlaceholder(template.DateStart) || this.ContainsPlaceholder(template.DateEnd);
        }

        protected virtual void SetDates(TaskPhoneCallTemplateBase template, TActivity bi, IPlaceholderService placeholderService)
        {
            // The start is always set: resolved date plus StartDateDelayDays plus TimeStart, e.g.
            // midnight on the 3rd with delay 2 and 10:30 gives the 5th at 10:30. The end follows
            // the same rule but only when DateEnd is not empty.
            DateTime dateStart = placeholderService.ReplaceAsDateTime(template.DateStart);
            bi.Properties["Activity_DateStart"].Value = dateStart.AddDays(template.StartDateDelayDays).Add(template.TimeStart);

            if (!string.IsNullOrEmpty(template.DateEnd))
            {
                DateTime dateEnd = placeholderService.ReplaceAsDateTime(template.DateEnd);
                bi.Properties["Activity_DateEnd"].Value = dateEnd.AddDays(template.EndDateDelayDays).Add(template.TimeEnd);
            }

            // The reminder is read back from Activity_DateStart, so it must follow the start
            // assignment. An offset of 15 gives 10:15 for a 10:30 start, a negative offset lands
            // after the start, and 0 sets no reminder.
            if (template.ReminderOffset != 0)
            {
                // Set a reminder.
                bi.Properties["Activity_DateReminder"].Value = bi.Properties["Activity_DateStart"].ValueAsDateTime.AddMinutes(template.ReminderOffset * (-1));
            }
        }
    }
}
