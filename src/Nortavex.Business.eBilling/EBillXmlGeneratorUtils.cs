/*
 * Static helpers for the e-bill XML code. One builds a traced exception for missing required
 * fields, one serializes an XmlDocument to UTF-8 bytes, one checks a due date against now, and one
 * renders an invoice's default report to PDF bytes through a temporary folder that is removed
 * afterwards.
 */
using System;
using System.IO;
using System.Xml;
using Nortavex.Connectivity.eBilling;
using OblaTec.BW2Browser;
using OblaTec.BusinessSuite.Reports;

namespace Nortavex.Business.eBilling
{

    [Obsolete("CR 41494")]
    internal static class EBillXmlGeneratorUtils
    {

        /// <summary>
        /// The message holds a {fieldName} placeholder filled by SetString. The exception is traced
        /// at information level and returned, so the caller decides whether to throw it.
        /// </summary>
        public static LocalizableException GetNullOrEmptyException(string fieldName)
        {
            LocalizableException e = new LocalizableException("EBillServiceEmptyField", "Required field [{fieldName}] is null or empty");
            e.LocalizableMessage.SetString("fieldName", fieldName);
            EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, e.Message);
            return e;
        }

        /// <summary>
        /// Encoding.UTF8 writes a byte order mark before the XML.
        /// </summary>
        public static byte[] GetXmlDocumentBytes(XmlDocument doc)
        {
            using (MemoryStream memoryStream = new MemoryStream())
            {
                XmlWriterSettings xmlSettings = new XmlWriterSettings();
                xmlSettings.Encoding = System.Text.Encoding.UTF8;
                using (XmlWriter xmlWriter = XmlWriter.Create(memoryStream, xmlSettings))
                {
                    doc.Save(xmlWriter);
                    // Flushing before reading Length makes sure buffered output has reached the
                    // stream. Without it, the returned bytes could be cut short.
                    xmlWriter.Flush();
                    byte[] objBytes = new byte[memoryStream.Length];
                    memoryStream.Seek(0, SeekOrigin.Begin);
                    memoryStream.Read(objBytes, 0, (int)memoryStream.Length);
                    return objBytes;
                }
            }
        }
        /// <summary>
        /// The due date must be later than now by more than one whole day. TimeSpan.Days truncates,
        /// so a gap of 1 day 23 hours gives Days = 1 and fails, while a gap of 2 days passes.
        /// </summary>
        public static bool IsDateDueValid(DateTime dateDue)
        {
            return DateTime.Compare(dateDue, DateTime.Now) > 0 && ((dateDue - DateTime.Now).Days > 1);
        }

        /// <summary>
        /// Opens the invoice item and casts it to Invoice to get its default report ID. That ID is
        /// converted to a GUID for ReportEngine.
        /// </summary>
        public static byte[] GetInvoiceReport(long invoiceId)
        {
            byte[] rs = null;
            OblaTec.BW2Browser.BusinessObjects.BusinessItem biInvoice = OblaTec.BW2Browser.Portal.CurrentInstance.OpenItem(invoiceId, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal);
            try
            {
                string reportId = OblaTec.BW2Browser.Portal.CurrentInstance.GetItemGUIDbyID(((OblaTec.BusinessSuite.Sales.Documents.Invoice)biInvoice).GetDefaultReportID());
                using (ReportEngine reportEngine = new ReportEngine(biInvoice, reportId, false, true))
                {
                    // A fresh GUID-named folder under TempPath\Reports keeps concurrent renders
                    // from colliding on the same file name.
                    string temporaryFolder = Path.Combine(OblaTec.BW2Browser.Portal.CurrentInstance.TempPath, "Reports\\", Guid.NewGuid().ToString());
                    if (!Directory.Exists(temporaryFolder))
                        Directory.CreateDirectory(temporaryFolder);
                    try
                    {
                        string reportFileName = Path.Combine(temporaryFolder, "Invoice_" + invoiceId + ".pdf");
                        try
                        {
                            reportEngine.SaveReportAs(reportFileName, ReportEngine.ReportSaveType.PDF);
                            rs = File.ReadAllBytes(reportFileName);
                        }
                        finally
                        {
                            // The file is deleted before the folder because the non-recursive
                            // Directory.Delete requires an empty directory.
                            File.Delete(reportFileName);
                        }
                    }
                    finally
                    {
                        Directory.Delete(temporaryFolder);
                    }
                }

            }
            finally
            {
                // Closing in finally releases the opened item even when rendering or file access
                // throws.
                if (biInvoice != null)
                    biInvoice.Close();
            }

            return rs;
        }
    }
}
