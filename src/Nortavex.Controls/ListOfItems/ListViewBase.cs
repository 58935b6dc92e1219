/*
 * Shared base for grid-based list views: it builds a DevExpress GridControl and a view of the
 * chosen type on first use, and offers columns, data binding, layout saving and focus keeping to
 * the concrete views. Init must run before Control is first read, since that read applies the
 * style manager, runs the column setup action passed to Init, and then calls the subclass hook
 * InitView. Most other members go through View, so they need Control to have been read first.
 * Setting Model records the focused row, rebinds the data inside an update batch, and then focuses
 * the same row again, either by handle or through a locate function.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

using OblaTec.BW2Browser.Skin;

using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.XtraGrid;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;

using Nortavex.Controls.Preview;
using Nortavex.Controls.Style;
using Nortavex.Utils;

namespace Nortavex.Controls.ListOfItems
{
    /// <summary>
    /// Holds one grid control and its main view, and rebuilds both if the control has been
    /// disposed.
    /// </summary>
    internal abstract class ListViewBase<TView> : IListView
        where TView : ColumnView
    {
        /// <summary>
        /// Column setup stored by Init and run each time the control is built.
        /// </summary>
        private Action initAction;
        private GridControl control;
        /// <summary>
        /// Maps the previously focused row object to its equivalent in new data, so focus can
        /// follow it across a model change.
        /// </summary>
        private Func<object, object> locateFunc;

        protected IViewStyleManager<TView> ViewStyleManager { get; private set; }
        public TView View { get; private set; }
        public bool IsControlInitialized => control != null && !control.IsDisposed;

        public ListViewBase(IViewStyleManager<TView> viewStyleManager)
        {
            ViewStyleManager = viewStyleManager;
        }

        /// <summary>
        /// The grid control, created on first use with a view of type TView: the style manager
        /// styles the view, the init action given to Init adds its columns, then InitView runs.
        /// </summary>
        public virtual Control Control
        {
            get
            {
                if (IsControlInitialized)
                {
                    return control;
                }

                control = new GridControl();
                // The view type is built through its constructor that takes the grid control,
                // which is why TView needs such a constructor.
                View = (TView)Activator.CreateInstance(typeof(TView), control);
                control.MainView = View;
                ViewStyleManager.ApplyStyle(View);
                initAction?.Invoke();
                InitView();
                return control;
            }
        }

        public virtual void Init(ISkin skin, Color backColor, Action initAction)
        {
            ViewStyleManager.Init(skin, backColor);
            this.initAction = initAction;
        }

        /// <summary>
        /// A snapshot of the current layout is taken first, so a stream that fails to load leaves
        /// the view as it was and the method returns false instead of throwing.
        /// </summary>
        public virtual bool TryRestoreLayoutFromStream(Stream stream)
        {
            using (var ms = new MemoryStream())
            {
                View.SaveLayoutToStream(ms);
                try
                {
                    View.RestoreLayoutFromStream(stream);
                    return true;
                }
                catch
                {
                    ms.Position = 0;
                    View.RestoreLayoutFromStream(ms);
                    return false;
                }
            }
        }

        public virtual void SaveLayoutToStream(Stream stream)
        {
            View?.SaveLayoutToStream(stream);
        }

        public void InitLocateFunc(Func<object, object> func)
        {
            locateFunc = func;
        }

        public object Model
        {
            get => View?.GridControl?.DataSource;
            set
            {
                if (View == null)
                {
                    throw new ArgumentNullException(nameof(View));
                }

                // Focus is recorded before the data source changes, because after the change the
                // old handle may point to a different row.
                OnBeforeSetModel();

                View.GridControl.BeginUpdate();
                try
                {
                    View.GridControl.DataSource = value;
                    View.GridControl.RefreshDataSource();
                }
                finally
                {
                    View.GridControl.EndUpdate();
                }

                OnAfterSetModel();
            }
        }

        public virtual void AddColumn(AddColumnInfo info)
        {
            if (View == null)
            {
                throw new ArgumentNullException(nameof(View));
            }

            if (info == null)
            {
                throw new ArgumentNullException(nameof(info));
            }

            var column = View.Columns.AddField(info.FieldName);
            // A missing caption becomes a single space.
            column.Caption = info.Caption?.Text ?? " ";
            if (info.Caption?.Image != null)
            {
                column.ImageOptions.Image = info.Caption.Image;
            }
            column.Visible = !info.IsHidden;
            // Null sizes keep the column's default width limits.
            column.Width = info.Width ?? column.Width;
            column.MinWidth = info.MinWidth ?? column.MinWidth;
            column.MaxWidth = info.MaxWidth ?? column.MaxWidth;
            // A value of 0 leaves the alignment at the appearance default.
            if (info.HorizontalAlignment != 0)
            {
                column.AppearanceCell.TextOptions.HAlignment = info.HorizontalAlignment;
            }
            // An explicit font wins; otherwise only the style of the current cell font is changed.
            if (info.ColumnFont != null)
            {
                column.AppearanceCell.Font = info.ColumnFont;
            }
            else if (!info.FontStyleName.IsEmpty())
            {
                column.AppearanceCell.Font = new Font(column.AppearanceCell.Font, info.FontStyleName.Parse<FontStyle>());
            }

            var repositoryItem = DisplayTypeHelper.GetRepositoryItem(info.DisplayType);
            if (repositoryItem != null)
            {
                View.GridControl.RepositoryItems.Add(repositoryItem);
                column.ColumnEdit = repositoryItem;
            }

            if (info.DisplayFormat != null)
            {
                var displayFormat = new FormatInfo();
                displayFormat.FormatType = info.DisplayFormat.FormatTypeName.Parse<FormatType>();
                displayFormat.FormatString = info.DisplayFormat.FormatString;
                column.DisplayFormat.Assign(displayFormat);
            }

            if (info.CustomUnboundColumnDataFunc != null)
            {
                // The original field name is kept in FieldNameSortGroup before the column is
                // renamed to an unbound name, and sorting uses the shown text.
                column.FieldNameSortGroup = column.FieldName;
                column.SortMode = DevExpress.XtraGrid.ColumnSortMode.DisplayText;
                column.FieldName = $"{nameof(GridColumn.UnboundType)}{column.AbsoluteIndex}";
                column.UnboundType = UnboundColumnType.Object;
                View.CustomUnboundColumnData += (s, e) =>
                {
                    if (e.Column != column)
                    {
                        return;
                    }

                    // The function receives the row object of the row being filled.
                    e.Value = info.CustomUnboundColumnDataFunc.Invoke(e.Row);
                };
            }
        }

        protected int FocusedRowHandle { get; private set; }
        protected object FocusedRow { get; private set; }

        protected virtual void OnBeforeSetModel()
        {
            FocusedRowHandle = View.FocusedRowHandle;
            FocusedRow = View.GetRow(FocusedRowHandle);
        }

        protected virtual void OnAfterSetModel()
        {
            if (locateFunc != null)
            {
                // With a locate function, the old focused row is mapped into the new data and then
                // looked up by object; if it is not found, focus is left as the grid set it.
                FocusedRow = locateFunc.Invoke(FocusedRow);
                if (FocusedRow == null)
                {
                    return;
                }

                FocusedRowHandle = View.FindRow(FocusedRow);
                if (FocusedRowHandle < 0)
                {
                    return;
                }
            }

            // Without a locate function the old handle is reused only if it is still in range:
            // handle 4 with 3 rows in the new data leaves focus unchanged.
            if (View.RowCount > FocusedRowHandle)
            {
                View.FocusedRowHandle = FocusedRowHandle;
            }
        }

        protected virtual void InitView()
        {
            View.OptionsBehavior.Editable = false;
        }

        protected string GetUnboundColumnFieldName(GridColumn column)
        {
            if (column == null)
            {
                throw new ArgumentNullException(nameof(column));
            }

            // Bound columns give an empty string; unbound ones return the field name saved in
            // FieldNameSortGroup by AddColumn.
            return column.UnboundType == UnboundColumnType.Bound ? string.Empty : column.FieldNameSortGroup;
        }

        public virtual void Refresh()
        {
            View.RefreshData();
        }
    }
}
