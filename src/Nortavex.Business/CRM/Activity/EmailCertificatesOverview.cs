/*
 * Handles the new and delete menu commands of the TGCertificates tree grid on this form. A new
 * item opens a file picker and loads the chosen file twice: once as the signer certificate and
 * once as a collection, which is kept only when it holds several certificates. The signer's chain
 * is built with online revocation checks, and any bundled certificates act as extra chain
 * material. If the chain fails, the user sees the status details and may still import. An email
 * address is then taken from the certificate, confirmed by the user and passed to
 * IEmailCertificateService. Delete sends each selected grid ID to the same service.
 */
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.CRM.Activity
{
    public class EmailCertificatesOverview : OblaTec.BusinessSuite.BusinessSuiteBase
    {
        protected override void OnControlEvent(OblaTec.BW2Browser.Forms.Control sender, OblaTec.BW2Browser.Forms.ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            // Both branches require the sender to be TGCertificates, so the same menu items on
            // other controls are left unhandled here.
            if (string.Equals(e.Name, "MenuItem.NewItem") && string.Equals(sender.Name, "TGCertificates"))
            {
                e.Handled = true;
                AddCertificate();
            }

            if (string.Equals(e.Name, "MenuItem.DeleteItem") && string.Equals(sender.Name, "TGCertificates"))
            {
                e.Handled = true;
                DeleteCertificates();
            }
        }

        private void AddCertificate()
        {
            var dialog = new System.Windows.Forms.OpenFileDialog
            {
                CheckFileExists = true,
                CheckPathExists = true,
                DereferenceLinks = true,
                Filter = "Security Certificate (*.cer, *.crt, *.der, *.p7b, *.p7s, *.pem)|*.cer;*.crt;*.der;*.p7b;*.p7s;*.pem",
                Multiselect = false,
            };

            if (dialog.ShowDialog() != System.Windows.Forms.DialogResult.OK) return;

            var certCollection = new System.Security.Cryptography.X509Certificates.X509Certificate2Collection();
            var signerCert = new System.Security.Cryptography.X509Certificates.X509Certificate2(dialog.FileName);
            
            try
            {
                certCollection.Import(dialog.FileName);
                // A single-certificate file gives a Count of 1 and is treated as having no extra
                // chain certificates, so only multi-certificate bundles feed the ExtraStore.
                if (certCollection.Count <= 1) certCollection = null;

                var chain = new System.Security.Cryptography.X509Certificates.X509Chain();
                // Online mode lets Build consult revocation sources, and a revocation problem
                // appears among the ChainStatus entries.
                chain.ChainPolicy.RevocationMode = System.Security.Cryptography.X509Certificates.X509RevocationMode.Online;
                if (certCollection != null) chain.ChainPolicy.ExtraStore.AddRange(certCollection);

                // A chain that does not build does not abort the import; the prompt defaults to No
                // and only an explicit Yes continues.
                if (!chain.Build(signerCert))
                {
                    var query = this.GetCaptionByKey("InvalidCertificateImportPrompt");

                    if (chain != null && chain.ChainStatus.Any())
                    {
                        // The status messages are trimmed and listed one per line below a blank
                        // line after the caption text.
                        query += System.Environment.NewLine + System.Environment.NewLine + string.Join(System.Environment.NewLine, chain.ChainStatus.Select(x => x.StatusInformation.Trim()));
                    }

                    if (this.Ask(OblaTec.BW2Browser.YesNoResult.No, query, "Prime", false, null, null) != OblaTec.BW2Browser.YesNoResult.Yes)
                        return;
                }

                #region email name

                // This falls back to the certificate's simple name when there is no email name;
                // the user can edit the result, and an empty answer stops the import.
                var email = signerCert.GetNameInfo(System.Security.Cryptography.X509Certificates.X509NameType.EmailName, false);

                if (string.IsNullOrEmpty(email))
                    email = signerCert.GetNameInfo(System.Security.Cryptography.X509Certificates.X509NameType.SimpleName, false);

                email = this.InputBox("email", "email", string.Empty, email, null, false);
                if (string.IsNullOrEmpty(email)) return;

                #endregion

                Nortavex.ContainerFactory.GetItem<IEmailCertificateService>().CreateCertificate(email, signerCert, certCollection, true);
            }
            finally
            {
                // The finally block also runs on the early returns after the prompt and the input
                // box, so the signer certificate is disposed even when the user aborts.
                signerCert?.Dispose();

                if (certCollection != null)
                {
                    foreach (var cert in certCollection)
                        cert.Dispose();
                }
            }
        }

        private void DeleteCertificates()
        {
            var ids = ((OblaTec.BW2Browser.Controls.TreeGrid)this.Host["TGCertificates"]).GetSelectedIDs();
            // With no selection, the method returns before resolving the service.
            if (!ids.Any()) return;

            var service = Nortavex.ContainerFactory.GetItem<IEmailCertificateService>();
            // The IDs are deleted one by one, so an exception partway through stops the loop after
            // some certificates are already removed.
            foreach (var i in ids) service.DeleteCertificate(i);
        }
    }
}
