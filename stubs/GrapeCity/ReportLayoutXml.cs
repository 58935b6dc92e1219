// Stand-in for GrapeCity ActiveReports (no registry serves it): writes a section report's
// layout (sections and controls with their bounds and texts) as XML for the designer's save.
using System.Xml.Linq;
using GrapeCity.ActiveReports.SectionReportModel;

namespace GrapeCity.ActiveReports.Design
{
    internal static class ReportLayoutXml
    {
        internal static void Save(SectionReport report, string path)
        {
            using (var w = System.Xml.XmlWriter.Create(path)) Write(report, w);
        }

        internal static void Write(SectionReport report, System.Xml.XmlWriter writer)
        {
            var root = new XElement("Report", new XAttribute("Name", report.Name ?? ""));
            foreach (var s in report.Sections)
            {
                var se = new XElement("Section", new XAttribute("Type", s.GetType().Name), new XAttribute("Name", s.Name ?? ""), new XAttribute("Height", s.Height));
                foreach (var c in s.Controls)
                    se.Add(new XElement("Control", new XAttribute("Type", c.GetType().Name), new XAttribute("Name", c.Name ?? ""),
                        new XAttribute("Left", c.Left), new XAttribute("Top", c.Top), new XAttribute("Width", c.Width), new XAttribute("Height", c.Height),
                        (c as Label)?.Text ?? (c as TextBox)?.Text ?? ""));
                root.Add(se);
            }
            root.SetAttributeValue("PrintWidth", report.PrintWidth);
            new XDocument(root).Save(writer);
        }
    }
}
