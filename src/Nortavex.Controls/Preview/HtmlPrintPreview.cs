/*
 * Opens the print preview for an HTML file. The file is loaded into a hidden WebBrowser, and once
 * the document has loaded, the browser's print preview dialog is shown. The browser is parented to
 * the application's main form while it loads, then detached and disposed as soon as the dialog has
 * been requested.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using Nortavex.Controls.Explorer;

namespace Nortavex.Controls.Preview
{
    class HtmlPrintPreview : IHtmlPrintPreview
    {
        public void Show(string filename)
        {
            // A missing file does nothing: no browser is created and no error is raised.
            if (File.Exists(filename))
            {
                var webBrowser = new WebBrowser();
                webBrowser.Visible = false;
                //Per evitare che dopo showPrintPreview rimanga aperta un'istanza di IEChrome
                webBrowser.Parent = GetMainForm();
                webBrowser.DocumentCompleted += PrintEmail;
                webBrowser.Navigate(filename);
            }
        }

        /// <summary>
        /// Uses an ExplorerForm only when exactly one is open. Otherwise it takes the first open
        /// WindowsForm flagged IsMainForm, or returns null if there is none, in which case the
        /// browser has no parent.
        /// </summary>
        private Form GetMainForm()
        {
            //Se c'è soltanto una istanza di ExplorerForm, usa quella come mainForm
            if (Application.OpenForms.OfType<ExplorerForm>().Count() == 1 && Application.OpenForms.OfType<ExplorerForm>().First() is Form singeForm)
            {
                return singeForm;
            }
            foreach (var form in Application.OpenForms.OfType<WindowsForm>())
            {
                if (form.IsMainForm)
                {
                    return form;
                }
            }
            return null;
        }

        private void PrintEmail(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            var webBrowser = (WebBrowser)sender;
            webBrowser.ShowPrintPreviewDialog();
            // Removing the handler and disposing the browser here means the preview opens only
            // once, on the first DocumentCompleted.
            webBrowser.DocumentCompleted -= PrintEmail;
            //Per evitare che dopo showPrintPreview rimanga aperta un'istanza di IEChrome
            webBrowser.Parent = null;
            webBrowser.Dispose();
        }
    }
}
