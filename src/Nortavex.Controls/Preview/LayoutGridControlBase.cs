/*
 * Base user control that pairs a layout area with a grid; subclasses supply the two
 * BindingSources, the LayoutControl and the GridView. Setting Model points the model source at the
 * model and the items source at its Items, so the layout editors and the grid rows switch
 * together. Init must run once the abstract members return live controls. It paints the layout and
 * its groups, translates texts and column captions, styles the grid and can wire a double-click
 * callback. The grid's own layout can be saved to and restored from a stream.
 */
using System;
using System.IO;
using System.Windows.Forms;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid;
using DevExpress.XtraLayout;
using OblaTec.BW2Browser.Skin;
using Nortavex.Controls.Style;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Controls.Preview
{
    /// <summary>
    /// Classe di base per le viste composte da contenuto in alto e griglia in basso
    /// </summary>
    public abstract class LayoutGridControlBase<TItem, TOptions, TModel> : UserControl, IViewControl<TModel>
        where TItem : class
        where TOptions : LayoutGridOptions<TItem>
        where TModel : LayoutGridModel<TItem>
    {
        /// <summary>
        /// Stile della griglia
        /// </summary>
        private readonly IViewStyleManager<GridView> gridStyleManager = new GridStyleManager();

        /// <summary>
        /// Model binding source del controllo
        /// </summary>
        protected abstract BindingSource ModelBindingSource { get; }

        /// <summary>
        /// Origine dati per le righe della griglia
        /// </summary>
        protected abstract BindingSource ItemsBindingSource { get; }

        protected abstract LayoutControl LayoutControl { get; }

        protected abstract GridView GridItems { get; }

        public Control Control => this;

        /// <summary>
        /// Modello da visualizzare nella vista
        /// </summary>
        public TModel Model
        {
            // Returns null when nothing is bound or when the source holds the type placeholder set
            // for a null model.
            get => ModelBindingSource?.DataSource as TModel;
            set
            {
                // With a null model, both sources receive a Type instead of an object, so the
                // bindings keep their property schema but show no data.
                ModelBindingSource.DataSource = value ?? (object)typeof(TModel);
                ItemsBindingSource.DataSource = value?.Items ?? (object)typeof(TItem);
            }
        }

        public virtual void Init(TOptions options)
        {
            LayoutControl.BackColor = options.BackColor;
            foreach (var item in LayoutControl.Items)
            {
                if (item is LayoutControlGroup group)
                {
                    group.AppearanceGroup.BackColor = options.BackColor;
                }
                // Only non-blank texts are looked up, and the translated text replaces the
                // original key in place.
                if (!string.IsNullOrWhiteSpace(item.Text))
                {
                    item.Text = options.Translation.GetTranslationText(item.Text);
                }
            }
            gridStyleManager.Init(options.Skin, options.BackColor);
            gridStyleManager.ApplyStyle(GridItems);
            foreach (GridColumn column in GridItems.Columns)
            {
                if (!string.IsNullOrWhiteSpace(column.Caption))
                {
                    column.Caption = options.Translation.GetTranslationText(column.Caption);
                }
            }
            // The click handler is attached only when a callback is supplied. It sees every cell
            // click and filters them below.
            if (options.OnDoubleClickItem != null)
            {
                GridItems.RowCellClick += (s, e) =>
                {
                    // A click count of 2 or more with the left button passes. A single click, or a
                    // double-click with another button, returns early.
                    if (e.Clicks < 2)
                    {
                        return;
                    }
                    if (e.Button != MouseButtons.Left)
                    {
                        return;
                    }
                    // The clicked row is cast to TItem and passed along with the column's field
                    // name; for example, double-clicking a Debit cell invokes the callback with
                    // that row and "Debit".
                    var item = (TItem)(s as GridView)?.GetRow(e.RowHandle);
                    options.OnDoubleClickItem.Invoke(item, e.Column.FieldName);
                };
            }
        }

        /// <summary>
        /// Persists only the grid view's layout, not the model data.
        /// </summary>
        public void SaveGridLayoutToStream(Stream stream)
        {
            GridItems.SaveLayoutToStream(stream);
        }

        public void RestoreGridLayoutFromStream(Stream stream)
        {
            GridItems.RestoreLayoutFromStream(stream);
        }
    }

    public class LayoutGridOptions<TItem> where TItem : class
    {
        public System.Drawing.Color BackColor { get; set; }

        public OblaTec.BW2Browser.TranslationCache Translation { get; set; }

        public ISkin Skin { get; set; }

        public Action<TItem, string> OnDoubleClickItem { get; set; }
    }
}
