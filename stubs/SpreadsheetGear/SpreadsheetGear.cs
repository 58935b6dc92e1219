// Stand-in for SpreadsheetGear (no registry serves it), written from the callers in part 038.
// Called members only: the callers are handed workbooks, worksheets, shapes and charts and make
// none, so these are interfaces; the view control is a WinForms control.
using System.Collections;
using System.Threading;
using SpreadsheetGear.Charts;
using SpreadsheetGear.Shapes;

namespace SpreadsheetGear
{
    public interface IWorkbook
    {
        IWorksheets Worksheets { get; }
        IWorkbookWindowInfo WindowInfo { get; }
    }

    public interface IWorksheets : IEnumerable
    {
    }

    public interface IWorksheet
    {
        string Name { get; set; }
        IWorkbook Workbook { get; }
        IShapes Shapes { get; }
        bool ProtectContents { get; set; }
        IWorksheetWindowInfo WindowInfo { get; }
    }

    public interface IWorkbookWindowInfo
    {
        bool DisplayWorkbookTabs { get; set; }
        bool DisplayHorizontalScrollBar { get; set; }
        bool DisplayVerticalScrollBar { get; set; }
    }

    public interface IWorksheetWindowInfo
    {
        bool DisplayHeadings { get; set; }
        bool DisplayGridlines { get; set; }
    }
}

namespace SpreadsheetGear.Shapes
{
    public enum ShapeType
    {
        Chart = 3
    }

    public interface IShapes : IEnumerable
    {
    }

    public interface IShape
    {
        ShapeType Type { get; }
        string Name { get; set; }
        IChart Chart { get; }
        void Delete();
    }
}

namespace SpreadsheetGear.Charts
{
    /// <summary>The chart types; the callers choose them by number (0 is none).</summary>
    public enum ChartType
    {
    }

    public interface IChart
    {
        bool HasTitle { get; set; }
        IChartTitle ChartTitle { get; }
        ChartType ChartType { get; set; }
    }

    public interface IChartTitle
    {
        bool IncludeInLayout { get; set; }
        string Text { get; set; }
    }
}

namespace SpreadsheetGear.Windows.Forms
{
    /// <summary>
    /// Shows a workbook. GetLock/ReleaseLock guard the workbook against other threads; the lock
    /// may be taken again by the thread that holds it.
    /// </summary>
    public class WorkbookView : System.Windows.Forms.Control
    {
        private readonly object workbookLock = new object();
        private IWorkbook activeWorkbook;

        public IWorkbook ActiveWorkbook
        {
            get => activeWorkbook;
            set { activeWorkbook = value; Invalidate(); }
        }

        /// <summary>The first worksheet of the active workbook.</summary>
        public IWorksheet ActiveWorksheet
        {
            get
            {
                if (activeWorkbook == null) return null;
                foreach (IWorksheet sheet in activeWorkbook.Worksheets) return sheet;
                return null;
            }
        }

        public bool AllowChartExplorer { get; set; } = true;
        public bool AllowEditCommands { get; set; } = true;
        public bool AllowRangeExplorer { get; set; } = true;
        public bool AllowShapeExplorer { get; set; } = true;
        public bool AllowWorkbookDesigner { get; set; } = true;
        public bool AllowWorkbookExplorer { get; set; } = true;

        public void GetLock() => Monitor.Enter(workbookLock);

        public void ReleaseLock() => Monitor.Exit(workbookLock);
    }
}
