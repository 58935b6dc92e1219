/*
 * Runs the email rule migration as a job and passes each progress event's message, current value
 * and percentage times 100 to the job status. Exceptions are logged and swallowed, so rows saved
 * before a failure remain.
 */
using System;
using OblaTec.BW2Browser.JobEngine;

namespace Nortavex.Business.EmailRules
{
    public class EmailRuleMigrationJob : JobCommandBase
    {
        public override void OnExecute()
        {
            base.OnExecute();

            try
            {
                new EmailRuleMigration(this.Portal)
                {
                    OnProgressChanged = (a) =>
                    {
                        this.UpdateJob(a.Message, a.Current, -1, -1, (int)(a.Percent * 100), 0L);
                    }
                }.ConvertItems();
            }
            catch (Exception ex)
            {
                this.Portal.Trace.Log(ex, this);
            }
        }
    }
}
