// Stand-in for SpreadsheetGear (no registry serves it), written from the callers in part 038.
// Called members only: a workbook holds worksheets, a worksheet holds shapes, a chart shape holds
// a chart; all of it lives in memory. The view control is a WinForms control.
using System.Collections;
using System.Collections.Generic;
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
        IWorksheet Add();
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

    /// <summary>Creates workbooks.</summary>
    public static class Factory
    {
        /// <summary>A new workbook with one worksheet, "Sheet1".</summary>
        public static IWorkbook GetWorkbook()
        {
            var workbook = new Workbook();
            workbook.Worksheets.Add();
            return workbook;
        }
    }

    internal sealed class Workbook : IWorkbook, IWorkbookWindowInfo
    {
        private readonly WorksheetList worksheets;

        public Workbook()
        {
            worksheets = new WorksheetList(this);
        }

        public IWorksheets Worksheets => worksheets;
        public IWorkbookWindowInfo WindowInfo => this;
        public bool DisplayWorkbookTabs { get; set; } = true;
        public bool DisplayHorizontalScrollBar { get; set; } = true;
        public bool DisplayVerticalScrollBar { get; set; } = true;
    }

    internal sealed class WorksheetList : IWorksheets
    {
        private readonly Workbook workbook;
        private readonly List<IWorksheet> items = new List<IWorksheet>();

        public WorksheetList(Workbook workbook)
        {
            this.workbook = workbook;
        }

        public IWorksheet Add()
        {
            var sheet = new Worksheet(workbook, "Sheet" + (items.Count + 1));
            items.Add(sheet);
            return sheet;
        }

        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    internal sealed class Worksheet : IWorksheet, IWorksheetWindowInfo
    {
        public Worksheet(IWorkbook workbook, string name)
        {
            Workbook = workbook;
            Name = name;
            Shapes = new ShapeList();
        }

        public string Name { get; set; }
        public IWorkbook Workbook { get; }
        public IShapes Shapes { get; }
        public bool ProtectContents { get; set; }
        public IWorksheetWindowInfo WindowInfo => this;
        public bool DisplayHeadings { get; set; } = true;
        public bool DisplayGridlines { get; set; } = true;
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
        IShape AddChart(double left, double top, double width, double height);
    }

    public interface IShape
    {
        ShapeType Type { get; }
        string Name { get; set; }
        IChart Chart { get; }
        void Delete();
    }

    internal sealed class ShapeList : IShapes
    {
        private readonly List<Shape> items = new List<Shape>();

        public IShape AddChart(double left, double top, double width, double height)
        {
            var shape = new Shape(this, ShapeType.Chart, "Chart " + (items.Count + 1), new Chart());
            items.Add(shape);
            return shape;
        }

        internal void Remove(Shape shape) => items.Remove(shape);

        // A copy, so that a shape may be deleted while the shapes are enumerated.
        public IEnumerator GetEnumerator() => items.ToArray().GetEnumerator();
    }

    internal sealed class Shape : IShape
    {
        private readonly ShapeList owner;

        public Shape(ShapeList owner, ShapeType type, string name, IChart chart)
        {
            this.owner = owner;
            Type = type;
            Name = name;
            Chart = chart;
        }

        public ShapeType Type { get; }
        public string Name { get; set; }
        public IChart Chart { get; }
        public void Delete() => owner.Remove(this);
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

    internal sealed class Chart : IChart, IChartTitle
    {
        public bool HasTitle { get; set; }
        public IChartTitle ChartTitle => this;
        public ChartType ChartType { get; set; }
        public bool IncludeInLayout { get; set; }
        public string Text { get; set; }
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
