// Stand-in for GrapeCity ActiveReports (no registry serves it): writes a section report's
// layout (sections and controls with their bounds, texts and data fields) as XML for the
// designer's save, and reads such a layout back.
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
                        new XAttribute("DataField", c.DataField ?? ""), (c as TextControlBase)?.Text ?? ""));
                root.Add(se);
            }
            root.SetAttributeValue("PrintWidth", report.PrintWidth);
            new XDocument(root).Save(writer);
        }

        /// <summary>Replaces the report's sections and controls by those of a layout <see cref="Write"/> wrote.</summary>
        internal static void Read(SectionReport report, System.Xml.XmlReader reader)
        {
            var root = XDocument.Load(reader).Root;
            if (root == null || root.Name != "Report")
                throw new System.FormatException("The file holds no report layout.");
            var sections = new System.Collections.Generic.List<Section>();
            foreach (var se in root.Elements("Section"))
            {
                var section = (Section)Create((string)se.Attribute("Type"), typeof(Section));
                section.Name = (string)se.Attribute("Name");
                section.Height = (float)se.Attribute("Height");
                foreach (var ce in se.Elements("Control"))
                {
                    var control = (ARControl)Create((string)ce.Attribute("Type"), typeof(ARControl));
                    control.Name = (string)ce.Attribute("Name");
                    control.SetBounds((float)ce.Attribute("Left"), (float)ce.Attribute("Top"), (float)ce.Attribute("Width"), (float)ce.Attribute("Height"));
                    var dataField = (string)ce.Attribute("DataField");
                    if (!string.IsNullOrEmpty(dataField)) control.DataField = dataField;
                    if (control is TextControlBase text) text.Text = ce.Value;
                    section.Controls.Add(control);
                }
                sections.Add(section);
            }
            report.Sections.Clear();
            report.Sections.AddRange(sections);
            report.Name = (string)root.Attribute("Name");
            var printWidth = (float?)root.Attribute("PrintWidth");
            if (printWidth.HasValue) report.PrintWidth = printWidth.Value;
        }

        private static object Create(string typeName, System.Type baseType)
        {
            var type = baseType.Assembly.GetType(baseType.Namespace + "." + typeName);
            if (type == null || type.IsAbstract || !baseType.IsAssignableFrom(type))
                throw new System.FormatException("Unknown report element type '" + typeName + "'.");
            return System.Activator.CreateInstance(type);
        }
    }
}
