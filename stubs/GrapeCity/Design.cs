// Stand-in for GrapeCity ActiveReports (no registry serves it): the report designer control and
// its events, written from the callers in part 016 (Reports/ActiveReport/Designer). Called
// members only. The designer edits the SectionReport model: selection, clipboard, z-order,
// alignment and undo work on the model; drawing of the layout surface is still to be written.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using GrapeCity.ActiveReports.SectionReportModel;

namespace GrapeCity.ActiveReports.Design
{
    public enum MeasurementUnits { Inch, Centimeter, Centimeters = Centimeter }

    public enum LayoutChangeType { Add, Delete, Modify, ParentChange, ToDo, Undo }

    public enum ContextMenuTypes { None, Section, Control, Report }

    public enum DesignerAction
    {
        AlignBottoms, AlignCenters, AlignLeft, AlignLefts, AlignMiddles, AlignRight, AlignRights, AlignTops,
        Bold, Borders, BringToFront, Center, CenterHorizontally, CenterVertically, Copy, Cut,
        DecreaseHorizSpace, DecreaseIndent, DecreaseVertSpace, Delete, FormatBorder, GroupSection,
        IncreaseHorizSpace, IncreaseIndent, IncreaseVertSpace, InsertGroupSection, InsertPageSection,
        InsertReportSection, Italic, Justify, MakeHorizSpaceEqual, MakeSameHeight, MakeSameSize,
        MakeSameWidth, MakeVertSpaceEqual, OpenReport, PageSection, Paste, RemoveHorizSpace,
        RemoveVertSpace, ReorderGroups, ReportSection, ReportSettings, SaveReport, SendToBack,
        SizeToGrid, ToggleBulletedList, Underline, ViewGrid
    }

    public class LayoutChangingArgs : EventArgs
    {
        public LayoutChangeType Type { get; set; }
        public string Name { get; set; }
        public object NewValue { get; set; }
    }

    public class LayoutChangedArgs : EventArgs
    {
        public LayoutChangeType Type { get; set; }
        public string Name { get; set; }
    }

    public class ContextMenuOpenArgs : EventArgs
    {
        public ContextMenuTypes MenuType { get; set; }
        public bool Cancel { get; set; }
    }

    public delegate void SelectionChangedEventHandler();

    /// <summary>Undo stack of removed or changed controls (control, section, index).</summary>
    public class UndoManager
    {
        private readonly Stack<Action> steps = new Stack<Action>();
        public int UndoCount => steps.Count;
        internal void Push(Action undo) => steps.Push(undo);
        public void Undo() { if (steps.Count > 0) steps.Pop()(); }
    }

    public class Designer : UserControl
    {
        private SectionReport report = new SectionReport();
        private readonly List<ARControl> clipboard = new List<ARControl>();

        public Designer() { UndoManager = new UndoManager(); }

        public SectionReport Report { get => report; set { report = value ?? new SectionReport(); Selection.Clear(); OnSelectionChanged(); } }
        /// <summary>
        /// Adding to this list raises no SelectionChanged, and clicks on the designer select
        /// nothing here, while the ActiveReports designer selects the clicked control or section.
        /// </summary>
        public List<object> Selection { get; } = new List<object>();
        public UndoManager UndoManager { get; }
        public MeasurementUnits DesignerUnits { get; set; }
        public float GridX { get; set; }
        public float GridY { get; set; }
        public bool DrawGrid { get; set; }
        public bool SnapGrid { get; set; }
        public bool IsDirty { get; set; }
        public bool LockControls { get; set; }
        public bool ShowDataSourceIcon { get; set; }
        public bool ReportTabsVisible { get; set; }
        public bool EnableScripting { get; set; }
        public object ToolBoxItem { get; set; }

        public event SelectionChangedEventHandler SelectionChanged;
        public event EventHandler StatusChanged;
        public event EventHandler<LayoutChangingArgs> LayoutChanging;
        public event EventHandler<LayoutChangedArgs> LayoutChanged;
        public event EventHandler<ContextMenuOpenArgs> ContextMenuOpen;

        protected void OnSelectionChanged() { SelectionChanged?.Invoke(); StatusChanged?.Invoke(this, EventArgs.Empty); }

        /// <summary>Starts an empty report with page header, detail and page footer.</summary>
        public void NewReport()
        {
            var r = new SectionReport();
            r.Sections.Add(new PageHeader { Name = "PageHeader" });
            r.Sections.Add(new Detail { Name = "Detail" });
            r.Sections.Add(new PageFooter { Name = "PageFooter" });
            Report = r;
            IsDirty = false;
        }

        /// <summary>Opens a layout that <see cref="SaveReport"/> wrote.</summary>
        public void LoadReport(FileInfo file)
        {
            var r = new SectionReport();
            using (var reader = System.Xml.XmlReader.Create(file.FullName)) r.LoadLayout(reader);
            Report = r;
            IsDirty = false;
        }

        /// <summary>Writes the layout (sections and their controls) as XML.</summary>
        public void SaveReport(FileInfo file)
        {
            ReportLayoutXml.Save(report, file.FullName);
            IsDirty = false;
        }

        private IEnumerable<ARControl> SelectedControls => Selection.OfType<ARControl>();

        public bool QueryActionEnabled(DesignerAction action)
        {
            switch (action)
            {
                case DesignerAction.Paste: return clipboard.Count > 0;
                case DesignerAction.Cut:
                case DesignerAction.Copy:
                case DesignerAction.Delete:
                case DesignerAction.BringToFront:
                case DesignerAction.SendToBack:
                    return SelectedControls.Any();
                case DesignerAction.AlignLefts: case DesignerAction.AlignRights: case DesignerAction.AlignTops:
                case DesignerAction.AlignBottoms: case DesignerAction.AlignCenters: case DesignerAction.AlignMiddles:
                case DesignerAction.MakeSameWidth: case DesignerAction.MakeSameHeight: case DesignerAction.MakeSameSize:
                    return SelectedControls.Count() > 1;
                case DesignerAction.ReportSection:
                    return !report.Sections.Any(s => s is ReportHeader);
                case DesignerAction.PageSection:
                    return !report.Sections.Any(s => s is PageHeader);
                // Actions that ExecuteAction rejects with NotSupportedException, such as Bold,
                // SaveReport or SizeToGrid, still report enabled here, while the ActiveReports
                // designer carries them out.
                default: return true;
            }
        }

        public bool QueryActionChecked(DesignerAction action) => action == DesignerAction.ViewGrid && DrawGrid;

        public void ExecuteAction(DesignerAction action)
        {
            var sel = SelectedControls.ToList();
            var first = sel.FirstOrDefault();
            switch (action)
            {
                case DesignerAction.Copy: clipboard.Clear(); clipboard.AddRange(sel); return;
                case DesignerAction.Cut: clipboard.Clear(); clipboard.AddRange(sel); Remove(sel); return;
                case DesignerAction.Delete: Remove(sel); return;
                case DesignerAction.Paste:
                    var target = Selection.OfType<Section>().FirstOrDefault() ?? first?.Parent ?? report.Sections.OfType<Detail>().FirstOrDefault();
                    if (target == null) return;
                    // Each pasted control is a shallow MemberwiseClone, so it keeps the source's
                    // Name and shares its reference-type members; the ActiveReports designer gives
                    // pasted controls new names.
                    foreach (var c in clipboard) { var copy = (ARControl)c.GetType().GetMethod("MemberwiseClone", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(c, null); target.Controls.Add(copy); }
                    Changed(LayoutChangeType.Add, null); return;
                case DesignerAction.BringToFront:
                    foreach (var c in sel) { c.Parent.Controls.Remove(c); c.Parent.Controls.Add(c); }
                    Changed(LayoutChangeType.Modify, first?.Name); return;
                case DesignerAction.SendToBack:
                    foreach (var c in sel) { var p = c.Parent; p.Controls.Remove(c); p.Controls.Insert(0, c); }
                    Changed(LayoutChangeType.Modify, first?.Name); return;
                case DesignerAction.AlignLefts: Apply(sel, c => c.Left = first.Left); return;
                case DesignerAction.AlignTops: Apply(sel, c => c.Top = first.Top); return;
                case DesignerAction.AlignRights: Apply(sel, c => c.Left = first.Left + first.Width - c.Width); return;
                case DesignerAction.AlignBottoms: Apply(sel, c => c.Top = first.Top + first.Height - c.Height); return;
                case DesignerAction.AlignCenters: Apply(sel, c => c.Left = first.Left + (first.Width - c.Width) / 2); return;
                case DesignerAction.AlignMiddles: Apply(sel, c => c.Top = first.Top + (first.Height - c.Height) / 2); return;
                case DesignerAction.MakeSameWidth: Apply(sel, c => c.Width = first.Width); return;
                case DesignerAction.MakeSameHeight: Apply(sel, c => c.Height = first.Height); return;
                case DesignerAction.MakeSameSize: Apply(sel, c => { c.Width = first.Width; c.Height = first.Height; }); return;
                case DesignerAction.ViewGrid: DrawGrid = !DrawGrid; return;
                case DesignerAction.InsertReportSection:
                    report.Sections.Insert(0, new ReportHeader { Name = "ReportHeader" });
                    report.Sections.Add(new ReportFooter { Name = "ReportFooter" });
                    Changed(LayoutChangeType.Add, null); return;
                case DesignerAction.InsertPageSection:
                    report.Sections.Insert(0, new PageHeader { Name = "PageHeader" });
                    report.Sections.Add(new PageFooter { Name = "PageFooter" });
                    Changed(LayoutChangeType.Add, null); return;
                case DesignerAction.InsertGroupSection:
                    int n = report.Sections.OfType<GroupHeader>().Count() + 1;
                    int detail = report.Sections.FindIndex(s => s is Detail);
                    if (detail < 0) detail = report.Sections.Count;
                    report.Sections.Insert(detail, new GroupHeader { Name = "GroupHeader" + n });
                    report.Sections.Insert(detail + 2, new GroupFooter { Name = "GroupFooter" + n });
                    Changed(LayoutChangeType.Add, null); return;
                default:
                    // Formatting, spacing and file actions need the layout surface, which this
                    // stand-in does not draw.
                    throw new NotSupportedException("Designer action " + action + " is not available in this stand-in.");
            }
        }

        private void Apply(List<ARControl> sel, Action<ARControl> change)
        {
            foreach (var c in sel)
            {
                var args = new LayoutChangingArgs { Type = LayoutChangeType.Modify, Name = c.Name, NewValue = new RectangleF(c.Left, c.Top, c.Width, c.Height) };
                LayoutChanging?.Invoke(this, args);
                float l = c.Left, t = c.Top, w = c.Width, h = c.Height;
                change(c);
                // Each control gets its own step, so undoing an alignment of three controls takes
                // three Undo calls. Paste, z-order changes and section inserts push no step,
                // unlike ActiveReports, whose undo also covers added controls.
                UndoManager.Push(() => { c.Left = l; c.Top = t; c.Width = w; c.Height = h; });
            }
            Changed(LayoutChangeType.Modify, sel.FirstOrDefault()?.Name);
        }

        private void Remove(List<ARControl> sel)
        {
            foreach (var c in sel)
            {
                LayoutChanging?.Invoke(this, new LayoutChangingArgs { Type = LayoutChangeType.Delete, Name = c.Name });
                var p = c.Parent; int i = p.Controls.IndexOf(c);
                p.Controls.Remove(c);
                UndoManager.Push(() => p.Controls.Insert(i, c));
                Selection.Remove(c);
            }
            Changed(LayoutChangeType.Delete, sel.FirstOrDefault()?.Name);
            OnSelectionChanged();
        }

        private void Changed(LayoutChangeType type, string name)
        {
            IsDirty = true;
            LayoutChanged?.Invoke(this, new LayoutChangedArgs { Type = type, Name = name });
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            if (e.Button != MouseButtons.Right) return;
            var args = new ContextMenuOpenArgs { MenuType = Selection.OfType<ARControl>().Any() ? ContextMenuTypes.Control : Selection.OfType<Section>().Any() ? ContextMenuTypes.Section : ContextMenuTypes.Report };
            ContextMenuOpen?.Invoke(this, args);
        }
    }
}
