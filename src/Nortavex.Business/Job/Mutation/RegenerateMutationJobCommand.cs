/*
 * Job command that runs the mutation regeneration service and shows its progress on the job. It
 * cancels the service through a token when the service is stopping or the job is cancelled, and
 * afterwards refreshes the portal cache.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.JobEngine;
using System;

namespace Nortavex.Business.Job.Mutation
{
    public class RegenerateMutationJobCommand : JobCommandBase
    {
        public override void OnExecute()
        {
            base.OnExecute();
            NoDeadlock();
            try
            {
                var regenMutationService = ContainerFactory.GetItem<IRegenerateMutationService>();
                var cancellationSource = new System.Threading.CancellationTokenSource();
                regenMutationService.RegenerateMutations(
                    (args) =>
                    {
                        // Cancellation is signalled only from this callback, so a stop request can
                        // take effect no earlier than the next progress report.
                        if (Service.Stopping)
                            cancellationSource.Cancel();

                        try
                        {
                            UpdateJob(args.Message, 0, 0, 0, (int)args.Percent);
                        }
                        catch (BW2JobCancelledException)
                        {
                            // The token is cancelled as well before the cancellation exception is
                            // rethrown.
                            cancellationSource.Cancel();
                            throw;
                        }
                    },
                    cancellationSource.Token);
                Portal.UpdateCache(null, -1);

                UpdateJob("Completed", -1, -1, -1, 100);
            }
            catch (Exception ex)
            {
                UpdateJob("Failed", -1, -1, -1, -1, JobNotificationIcon.ID.Error);
                ErrorText = ex.Message;
            }
        }
    }
}
