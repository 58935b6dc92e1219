/*
 * Shows a report preview for a sales document in its host's preview pane, debouncing repeated
 * requests through DebouncedTaskRunner. Init must be called first to bind the document that every
 * later step reads. GeneratePreview hands the runner two steps. The first is a readiness task that
 * polls until the preview form has a window handle. The second builds the report engine and shows
 * a viewer on that form's UI thread, disposing the engine afterwards.
 */
namespace Nortavex.Business.Sales
{
    using System;
    using System.Threading.Tasks;
    using OblaTec.BusinessSuite.Sales.Documents;
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.BusinessObjects;
    using OblaTec.BW2Browser.Forms;
    using OblaTec.BusinessSuite.Reports;

    public class SalesDocumentReportController : ISalesDocumentReportController
    {
        private readonly Portal portal;
        private readonly DebouncedTaskRunner debouncedTaskRunner;
        private DocumentBase document;

        public SalesDocumentReportController(Portal portal)
        {
            this.portal = portal;
            this.debouncedTaskRunner = new DebouncedTaskRunner(2000, 5000);
        }

        public void Init(BusinessItem document)
        {
            // Any item that isn't a DocumentBase leaves document null, which
            // CreatePreviewReportEngine treats as nothing to show.
            this.document = document as DocumentBase;
        }

        public void GeneratePreview()
        {
            debouncedTaskRunner.Execute(GetPreviewHostReadyTask, GeneratePreviewTask);
        }

        private void ShowPreview(ReportEngine reportEngine)
        {
            try
            {
                // A null engine means there is no document or it is closed, so nothing is shown.
                if (reportEngine != null)
                {
                    OblaTec.BusinessSuite.Reports.ActiveReport.Viewer viewer = portal.CreateTypedItem<OblaTec.BusinessSuite.Reports.ActiveReport.Viewer>(Business.Constants.Common.Objects.ReportViewer.Guid, false);
                    viewer.ReportEngine = reportEngine;
                    viewer.Show(document.Host.PreviewHost);
                    if (viewer.SubReportsToolbar != null)
                    {
                        viewer.SubReportsToolbar.Visible = false;
                    }

                    document.Host.ShowPreview();
                }
            }
            finally
            {
                // The engine is disposed in every case, whether Show returns or throws.
                reportEngine?.Dispose();
            }
        }

        private ReportEngine CreatePreviewReportEngine()
        {
            if (null == document || document.IsClosed)
            {
                return null;
            }

            return document.CreatePreviewReportEngine();
        }

        async Task GetPreviewHostReadyTask()
        {
            // Control.Invoke needs a created handle, so generation waits here. It polls every 100
            // ms and cancels with TaskCanceledException once the document closes.
            while (!document.Host.PreviewHost.GetForm.IsHandleCreated)
            {
                if (document.IsClosed)
                {
                    throw new TaskCanceledException("Document is closed");
                }

                await Task.Delay(100);
            }
        }
        async Task GeneratePreviewTask()
        {
            // Although started on the thread pool, the work is marshalled back by Invoke onto the
            // form's UI thread, where the engine and viewer are created and shown.
            await Task.Run(() =>
            {
                document.Host.PreviewHost.GetForm.Invoke(new Action(() =>
                {
                    ReportEngine reportEngine = CreatePreviewReportEngine();
                    ShowPreview(reportEngine);
                }));
            });
        }
    }
}
