// Stand-in for Microsoft Excel automation (Office is not available here): in-memory objects with
// only the members the parts call late bound.
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace OfficeStandIn.Excel
{
    [ComVisible(true)]
    public class Workbook
    {
        private readonly Workbooks owner;

        internal Workbook(Application app, Workbooks owner)
        {
            Application = app;
            this.owner = owner;
            Worksheets = new Sheets(this);
            Worksheets.Add();
            PivotCaches = new PivotCaches();
        }

        public Application Application { get; }
        public Sheets Worksheets { get; }
        public Sheets Sheets => Worksheets;
        public Worksheet ActiveSheet => Worksheets[1];
        public PivotCaches PivotCaches { get; }
        public bool Saved { get; set; } = true;
        public string FullName { get; internal set; } = "";

        /// <summary>Writes every sheet as tab-separated text (sheets after the first into "name_n" files).</summary>
        public void SaveAs(object fileName, object fileFormat = null, object password = null)
        {
            var path = (string)fileName;
            for (int i = 1; i <= Worksheets.Count; i++)
            {
                var target = i == 1 ? path : Path.Combine(Path.GetDirectoryName(Path.GetFullPath(path)) ?? "",
                    Path.GetFileNameWithoutExtension(path) + "_" + i + Path.GetExtension(path));
                File.WriteAllText(target, Worksheets[i].ToText(), Encoding.UTF8);
            }
            FullName = Path.GetFullPath(path);
            Saved = true;
        }

        public void Save()
        {
            if (FullName != "") SaveAs(FullName);
        }

        public void Close(object saveChanges = null, object fileName = null, object routeWorkbook = null)
        {
            if (saveChanges is bool b && b) Save();
            owner.Remove(this);
        }

        /// <summary>Printing is not available; the call does nothing.</summary>
        public void PrintOut(object a1 = null, object a2 = null, object a3 = null, object a4 = null, object a5 = null, object a6 = null, object a7 = null, object a8 = null) { }

        public void Activate() { }
    }
}
