// Stand-in for Microsoft Excel automation (Office is not available here): in-memory objects with
// only the members the parts call late bound.
using System.Runtime.InteropServices;

namespace OfficeStandIn.Excel
{
    /// <summary>
    /// "Excel.Application": an invisible Excel that keeps its workbooks in memory.
    /// </summary>
    [ComVisible(true)]
    [ProgId("Excel.Application")]
    [ClassInterface(ClassInterfaceType.AutoDispatch)]
    public class Application
    {
        public Application()
        {
            Workbooks = new Workbooks(this);
            Charts = new Charts();
        }

        public bool Visible { get; set; }
        public bool ScreenUpdating { get; set; } = true;
        public bool Interactive { get; set; } = true;
        public string Caption { get; set; } = "Microsoft Excel";
        public Workbooks Workbooks { get; }
        public Charts Charts { get; }

        /// <summary>The workbook opened or added last.</summary>
        public Workbook ActiveWorkbook => Workbooks.Count > 0 ? Workbooks[Workbooks.Count] : null;

        /// <summary>Ends Excel: the workbooks are closed without saving.</summary>
        public void Quit() => Workbooks.Clear();
    }
}
