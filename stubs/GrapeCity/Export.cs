// Stand-in for GrapeCity ActiveReports (no registry serves it): exports of a rendered section
// document and printing, written from the callers in part 016 (ReportBase.SaveAs, print).
// Called members only. Each export writes the pages' texts in the target format; PDF and XLSX
// pages are drawn as images and handed on to PDFsharp; XLSX is written with DocumentFormat.OpenXml.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Windows.Forms;
using GrapeCity.ActiveReports.Document;

namespace GrapeCity.ActiveReports
{
    public static class PrintExtension
    {
        /// <summary>Prints the document, asking for the printer first when showPrintDialog is set.</summary>
        public static bool Print(SectionDocument document, bool showPrintDialog, bool showPrintProgressDialog, bool usePrintingThread = true)
        {
            if (showPrintDialog)
                using (var dialog = new PrintDialog { Document = document.Printer, UseEXDialog = true })
                    if (dialog.ShowDialog() != DialogResult.OK) return false;
            if (!showPrintProgressDialog) document.Printer.PrintController = new System.Drawing.Printing.StandardPrintController();
            document.Printer.Print();
            return true;
        }
    }
}

namespace GrapeCity.ActiveReports.Export.Xml.Section
{
    public class TextExport
    {
        public void Export(SectionDocument document, string fileName) =>
            File.WriteAllText(fileName, string.Join("\f", document.Pages.Select(p => p.Text)), Encoding.UTF8);
    }
}

namespace GrapeCity.ActiveReports.Export.Html.Section
{
    public class HtmlExport
    {
        public void Export(SectionDocument document, string fileName)
        {
            var sb = new StringBuilder("<html><body>");
            foreach (var page in document.Pages)
            {
                sb.Append("<div style=\"position:relative;page-break-after:always\">");
                foreach (var item in page.Items)
                    sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "<div style=\"position:absolute;left:{0}in;top:{1}in;width:{2}in\">{3}</div>",
                        item.Bounds.X, item.Bounds.Y, item.Bounds.Width, WebUtility.HtmlEncode(item.Text));
                sb.Append("</div>");
            }
            File.WriteAllText(fileName, sb.Append("</body></html>").ToString(), Encoding.UTF8);
        }
    }
}

namespace GrapeCity.ActiveReports.Export.Word.Section
{
    public class RtfExport
    {
        public void Export(SectionDocument document, string fileName)
        {
            var sb = new StringBuilder(@"{\rtf1\ansi ");
            foreach (var page in document.Pages)
            {
                foreach (var item in page.Items)
                {
                    foreach (char c in item.Text)
                        sb.Append(c == '\\' || c == '{' || c == '}' ? "\\" + c : c > 127 ? "\\u" + (int)c + "?" : c.ToString());
                    sb.Append(@"\par ");
                }
                sb.Append(@"\page ");
            }
            File.WriteAllText(fileName, sb.Append('}').ToString(), Encoding.ASCII);
        }
    }
}

namespace GrapeCity.ActiveReports.Export.Pdf.Section
{
    public enum PdfVersion { Pdf12 = 0, Pdf13, Pdf14, Pdf15, Pdf16, Pdf17, PdfA3b = 16 }

    public class PdfExport
    {
        public PdfVersion Version { get; set; } = PdfVersion.Pdf15;
        public void Export(SectionDocument document, string fileName)
        {
            using (var pdf = new PdfSharp.Pdf.PdfDocument())
            {
                foreach (var page in document.Pages)
                {
                    var p = pdf.AddPage();
                    p.Width = PdfSharp.Drawing.XUnit.FromInch(page.Width);
                    p.Height = PdfSharp.Drawing.XUnit.FromInch(page.Height);
                    using (var bmp = page.Render(150f))
                    using (var png = new MemoryStream())
                    {
                        bmp.Save(png, System.Drawing.Imaging.ImageFormat.Png);
                        png.Position = 0;
                        using (var image = PdfSharp.Drawing.XImage.FromStream(png))
                        using (var g = PdfSharp.Drawing.XGraphics.FromPdfPage(p))
                            g.DrawImage(image, 0, 0, p.Width.Point, p.Height.Point);
                    }
                }
                pdf.Save(fileName);
            }
        }
    }
}

namespace GrapeCity.ActiveReports.Export.Excel.Section
{
    public enum FileFormat { Xls97Plus, Xls95, Xlsx }

    public class XlsExport
    {
        public FileFormat FileFormat { get; set; }
        /// <summary>Writes one row per page item (page number, text) into the first sheet.</summary>
        public void Export(SectionDocument document, string fileName)
        {
            if (FileFormat != FileFormat.Xlsx)
                throw new NotSupportedException("Only the Xlsx format is written by this stand-in.");
            using (var doc = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Create(fileName, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook))
            {
                var wb = doc.AddWorkbookPart();
                wb.Workbook = new DocumentFormat.OpenXml.Spreadsheet.Workbook();
                var ws = wb.AddNewPart<DocumentFormat.OpenXml.Packaging.WorksheetPart>();
                var data = new DocumentFormat.OpenXml.Spreadsheet.SheetData();
                for (int i = 0; i < document.Pages.Count; i++)
                    foreach (var item in document.Pages[i].Items)
                    {
                        var row = new DocumentFormat.OpenXml.Spreadsheet.Row();
                        row.Append(new DocumentFormat.OpenXml.Spreadsheet.Cell { DataType = DocumentFormat.OpenXml.Spreadsheet.CellValues.Number, CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(i + 1) });
                        row.Append(new DocumentFormat.OpenXml.Spreadsheet.Cell { DataType = DocumentFormat.OpenXml.Spreadsheet.CellValues.InlineString, InlineString = new DocumentFormat.OpenXml.Spreadsheet.InlineString(new DocumentFormat.OpenXml.Spreadsheet.Text(item.Text)) });
                        data.Append(row);
                    }
                ws.Worksheet = new DocumentFormat.OpenXml.Spreadsheet.Worksheet(data);
                var sheets = wb.Workbook.AppendChild(new DocumentFormat.OpenXml.Spreadsheet.Sheets());
                sheets.Append(new DocumentFormat.OpenXml.Spreadsheet.Sheet { Id = wb.GetIdOfPart(ws), SheetId = 1, Name = "Report" });
                wb.Workbook.Save();
            }
        }
    }
}

namespace GrapeCity.ActiveReports.Export.Image.Tiff.Section
{
    public class TiffExport
    {
        /// <summary>
        /// Writes the pages as one multi-page TIFF: 8-bit grey, PackBits-compressed, 150 dpi.
        /// Written here because Mono's GDI+ cannot add frames to a TIFF.
        /// </summary>
        public void Export(SectionDocument document, string fileName)
        {
            using (var file = new FileStream(fileName, FileMode.Create, FileAccess.Write))
            using (var w = new BinaryWriter(file))
            {
                w.Write((byte)'I'); w.Write((byte)'I'); w.Write((ushort)42);
                long nextIfdPointer = file.Position;
                w.Write(0u);
                foreach (var page in document.Pages)
                {
                    int width, height;
                    byte[] strip;
                    using (var bmp = page.Render(150f))
                    {
                        width = bmp.Width; height = bmp.Height;
                        strip = PackBits(Grey(bmp));
                    }
                    long stripOffset = file.Position;
                    w.Write(strip);
                    if (file.Position % 2 == 1) w.Write((byte)0);
                    long resolutionOffset = file.Position;
                    w.Write(150u); w.Write(1u);
                    long ifd = file.Position;
                    file.Position = nextIfdPointer; w.Write((uint)ifd); file.Position = ifd;
                    var tags = new (ushort Tag, ushort Type, uint Value)[]
                    {
                        (254, 4, 2), (256, 4, (uint)width), (257, 4, (uint)height), (258, 3, 8), (259, 3, 32773),
                        (262, 3, 1), (273, 4, (uint)stripOffset), (277, 3, 1), (278, 4, (uint)height),
                        (279, 4, (uint)strip.Length), (282, 5, (uint)resolutionOffset), (283, 5, (uint)resolutionOffset), (296, 3, 2)
                    };
                    w.Write((ushort)tags.Length);
                    foreach (var t in tags)
                    {
                        w.Write(t.Tag); w.Write(t.Type); w.Write(1u);
                        if (t.Type == 3) { w.Write((ushort)t.Value); w.Write((ushort)0); } else w.Write(t.Value);
                    }
                    nextIfdPointer = file.Position;
                    w.Write(0u);
                }
            }
        }

        private static byte[] Grey(System.Drawing.Bitmap bmp)
        {
            var rect = new System.Drawing.Rectangle(0, 0, bmp.Width, bmp.Height);
            var data = bmp.LockBits(rect, System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
            try
            {
                var raw = new byte[data.Stride * bmp.Height];
                System.Runtime.InteropServices.Marshal.Copy(data.Scan0, raw, 0, raw.Length);
                var grey = new byte[bmp.Width * bmp.Height];
                for (int y = 0; y < bmp.Height; y++)
                    for (int x = 0; x < bmp.Width; x++)
                    {
                        int i = y * data.Stride + x * 4;
                        grey[y * bmp.Width + x] = (byte)((raw[i] * 29 + raw[i + 1] * 150 + raw[i + 2] * 77) >> 8);
                    }
                return grey;
            }
            finally { bmp.UnlockBits(data); }
        }

        /// <summary>PackBits run-length coding (TIFF compression 32773).</summary>
        private static byte[] PackBits(byte[] input)
        {
            var output = new MemoryStream();
            int i = 0;
            while (i < input.Length)
            {
                int run = 1;
                while (i + run < input.Length && run < 128 && input[i + run] == input[i]) run++;
                if (run > 1)
                {
                    output.WriteByte((byte)(1 - run)); output.WriteByte(input[i]); i += run;
                    continue;
                }
                int start = i;
                while (i < input.Length && i - start < 128 && (i + 1 >= input.Length || input[i + 1] != input[i])) i++;
                if (i == start) i++;
                output.WriteByte((byte)(i - start - 1));
                output.Write(input, start, i - start);
            }
            return output.ToArray();
        }
    }
}
