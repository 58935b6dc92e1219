/*
 * Scheduled job that runs the stock quantity export through a service taken from the container and
 * shows its progress on the job. Each progress event is also the point of cancellation: when the
 * service is stopping the handler throws BW2CancelledException, which unwinds the export and marks
 * the job Interrupted. Any other failure is logged and the job is rescheduled.
 */
using System.Diagnostics;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Job
{
    public class ExportStockQuantityChangesJob : OblaTec.BW2Browser.JobEngine.JobCommandBase
    {
        public override void OnExecute()
        {
            try
            {
                this.UpdateJob("Running stock quantity update job ...");

                CalculateAndExportStockQuantities();

                // Reschedule event by configuration
                this.RescheduleByConfiguration();
            }
            catch (BW2CancelledException)
            {
                Portal.Trace.Log("Running stock quantity update job has been cancelled", this);
                // A cancelled run is not rescheduled, unlike a successful or failed one.
                this.Status = OblaTec.BW2Browser.JobEngine.JobCommandBase.ResultCode.Interrupted;
            }
            catch (System.Exception ex)
            {
                ts.Error(ex, "Running stock quantity update job failed");
                ts.TraceEvent(TraceEventType.Critical, 1000, "Running stock quantity update job failed: " + ex.Message);

                // A failure is swallowed after logging and still reschedules the job.
                RescheduleByConfiguration();
                return;
            }
        }

        private void CalculateAndExportStockQuantities()
        {
            //using service instead of direct dll reference to avoid lock preventing update of services dll
            var export = ContainerFactory.GetItem<OblaTec.BusinessSuite.IEShopExport>(null);

            export.Initialize();

            try
            {
                // Detached in finally so the export stops calling this job after success, failure
                // or cancellation.
                export.OnProgressChanged += new System.EventHandler<Nortavex.ProgressEventArgs>(StockExport_OnProgressChanged);

                export.ExportStockQuantities();
            }
            finally
            {
                export.OnProgressChanged -= new System.EventHandler<Nortavex.ProgressEventArgs>(StockExport_OnProgressChanged);
            }
        }

        private void StockExport_OnProgressChanged(object sender, Nortavex.ProgressEventArgs e)
        {
            if (this.Service.Stopping)
            {
                throw new BW2CancelledException("Service is stopping");
            }

            // Only the message and percent are passed on, and the percent is cut to an int by the
            // cast.
            this.UpdateJob(e.Message, 0, 0, 0, (int)e.Percent);            
        }

        static readonly TraceSource ts = new TraceSource("Connectivity.EShop");
    }
}
