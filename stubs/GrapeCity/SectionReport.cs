// Stand-in for GrapeCity ActiveReports (no registry serves it): the section report and its run
// loop, written from the callers in part 016. Called members only.
using System;
using System.Collections.Generic;
using System.Linq;
using GrapeCity.ActiveReports.Data;
using GrapeCity.ActiveReports.SectionReportModel;

namespace GrapeCity.ActiveReports
{
    /// <summary>
    /// A banded report. Run raises ReportStart and DataInitialize, then fetches records until
    /// FetchData sets EOF, formatting the detail once per record, and ends with ReportEnd.
    /// </summary>
    public class SectionReport : IDisposable
    {
        public class FetchEventArgs : EventArgs
        {
            public bool EOF { get; set; } = true;
        }

        public SectionCollection Sections { get; } = new SectionCollection();
        public FieldCollection Fields { get; } = new FieldCollection();
        public GrapeCity.ActiveReports.Document.Section.PageSettings PageSettings { get; set; } = new GrapeCity.ActiveReports.Document.Section.PageSettings();
        public StyleSheet StyleSheet { get; } = new StyleSheet();
        /// <summary>The report that holds this one as a subreport.</summary>
        public SectionReport ParentReport { get; set; }
        /// <summary>Printable width in inches.</summary>
        public float PrintWidth { get; set; } = 6.5f;

        /// <summary>Writes the layout (sections, controls and fields) as XML.</summary>
        public void SaveLayout(System.Xml.XmlWriter writer) => GrapeCity.ActiveReports.Design.ReportLayoutXml.Write(this, writer);

        /// <summary>Reads a layout that <see cref="SaveLayout"/> wrote.</summary>
        public void LoadLayout(System.Xml.XmlReader reader) => GrapeCity.ActiveReports.Design.ReportLayoutXml.Read(this, reader);
        public object DataSource { get; set; }
        public GrapeCity.ActiveReports.Document.SectionDocument Document { get; } = new GrapeCity.ActiveReports.Document.SectionDocument();
        public string Name { get; set; }

        public event EventHandler ReportStart;
        public event EventHandler ReportEnd;
        public event EventHandler PageStart;
        public event EventHandler DataInitialize;
        public event EventHandler<FetchEventArgs> FetchData;

        public static float CmToInch(float cm) => cm / 2.54f;
        public static float InchToCm(float inch) => inch * 2.54f;

        /// <summary>Printable page height in inches; a section that does not fit starts a new page.</summary>
        public float PageHeight => PageSettings.PaperHeight - PageSettings.Margins.Top - PageSettings.Margins.Bottom;

        private GrapeCity.ActiveReports.Document.Section.Page page;
        private float y;

        public void Run()
        {
            Document.Pages.Clear();
            page = null;
            ReportStart?.Invoke(this, EventArgs.Empty);
            DataInitialize?.Invoke(this, EventArgs.Empty);
            Lay(typeof(ReportHeader));
            Lay(typeof(PageHeader));
            if (FetchData == null)
            {
                Lay(typeof(Detail));
            }
            else
            {
                while (true)
                {
                    var e = new FetchEventArgs();
                    FetchData(this, e);
                    if (e.EOF) break;
                    Lay(typeof(GroupHeader));
                    Lay(typeof(Detail));
                    Lay(typeof(GroupFooter));
                }
            }
            Lay(typeof(PageFooter));
            Lay(typeof(ReportFooter));
            ReportEnd?.Invoke(this, EventArgs.Empty);
        }

        private void Lay(Type kind)
        {
            foreach (var s in Sections)
            {
                if (s.GetType() != kind || !s.Visible) continue;
                // A text box bound to a data field shows the field's current value, in its output
                // format when it has one, before the section's Format handlers run.
                foreach (var tb in s.Controls.OfType<TextBox>())
                    if (Fields.Contains(tb.DataField))
                    {
                        tb.Value = Fields[tb.DataField].Value;
                        tb.Text = tb.Value is IFormattable f && !string.IsNullOrEmpty(tb.OutputFormat) ? f.ToString(tb.OutputFormat, null) : Convert.ToString(tb.Value);
                    }
                s.RaiseFormat();
                if (!s.Visible) continue;
                s.RaiseBeforePrint();
                if (page == null || y + s.Height > PageHeight)
                {
                    page = new GrapeCity.ActiveReports.Document.Section.Page { Width = PageSettings.PaperWidth, Height = PageSettings.PaperHeight };
                    Document.Pages.Add(page);
                    y = 0;
                    PageStart?.Invoke(this, EventArgs.Empty);
                }
                foreach (var c in s.Controls)
                {
                    if (!c.Visible) continue;
                    string text = (c as Label)?.Text ?? (c as TextBox)?.Text ?? (c as CheckBox)?.Text ?? (c as RichTextBox)?.Text;
                    if (text != null) page.Items.Add((new System.Drawing.RectangleF(PageSettings.Margins.Left + c.Left, PageSettings.Margins.Top + y + c.Top, c.Width, c.Height), text));
                }
                y += s.Height;
                s.RaiseAfterPrint();
            }
        }

        public void Dispose() { }
    }


    public class FieldCollection
    {
        private readonly Dictionary<string, Field> fields = new Dictionary<string, Field>(StringComparer.OrdinalIgnoreCase);
        public Field this[string name] => fields[name];
        public int Count => fields.Count;
        public void Add(string name) { if (!fields.ContainsKey(name)) fields[name] = new Field { Name = name }; }
        public bool Contains(string name) => name != null && fields.ContainsKey(name);
    }
}

namespace GrapeCity.ActiveReports.Data
{
    /// <summary>A data field of the report, set per record in FetchData.</summary>
    public class Field
    {
        public string Name { get; set; }
        public object Value { get; set; }
    }
}
