/*
 * Adds card-specific behaviour to the shared grid-list base: the view is a layout view that shows
 * each row as a card. The public methods are meant to run after the base class has created the
 * view, since each one throws when View is still null. Click and double-click helpers register
 * handlers that look up which part of a card was hit and pass that card's row object to a caller's
 * action. Other helpers set the card caption text and icon, the card size and the view mode, or
 * turn one column into an unbound picture field laid out beside the card's other fields.
 */
using System;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;

using OblaTec.BW2Browser.Skin;

using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Layout;
using DevExpress.XtraGrid.Views.Layout.Events;
using DevExpress.XtraLayout.Customization;
using DevExpress.XtraLayout.Utils;

using Nortavex.Controls.Style;
using Nortavex.Utils;

namespace Nortavex.Controls.ListOfItems.Card
{
    /// <summary>
    /// Card form of the list view, built on a DevExpress LayoutView.
    /// </summary>
    internal class CardView : ListViewBase<LayoutView>, ICardView
    {
        public CardView(IViewStyleManager<LayoutView> viewStyleManager) : base(viewStyleManager)
        {
        }

        public void AddCardCaptionDoubleClickAction(Action<object> action)
        {
            if (View == null)
            {
                throw new ArgumentNullException(nameof(View));
            }
            if (action == null)
            {
                throw new ArgumentNullException(nameof(action));
            }

            // Each call adds one more handler, so calling this twice runs both actions on every
            // caption double-click.
            View.DoubleClick += (s, e) =>
            {
                var eMouse = e as DevExpress.Utils.DXMouseEventArgs;
                var view = s as LayoutView;
                // The hit test turns the mouse position into the card part under it, so
                // double-clicks on field values or empty space are ignored here.
                var hi = view.CalcHitInfo(eMouse.Location);
                if (!hi.InCardCaption)
                {
                    return;
                }
                var data = view.GetRow(hi.RowHandle);
                action(data);
            };
        }

        public void AddFieldValueDoubleClickAction(string fieldName, Action<object> action)
        {
            if (View == null)
            {
                throw new ArgumentNullException(nameof(View));
            }
            if (action == null)
            {
                throw new ArgumentNullException(nameof(action));
            }

            View.DoubleClick += (s, e) =>
            {
                var eMouse = e as DevExpress.Utils.DXMouseEventArgs;
                var view = s as LayoutView;
                var hi = view.CalcHitInfo(eMouse.Location);
                if (!hi.InFieldValue)
                {
                    return;
                }

                var field = hi.HitField;
                // An empty field name matches any field value; otherwise only the named field
                // fires the action.
                if (!fieldName.IsEmpty() && field.FieldName != fieldName)
                {
                    return;
                }

                var data = view.GetRow(hi.RowHandle);
                action(data);
            };
        }

        public void AddFieldValueClickAction(string fieldName, Action<object> action)
        {
            if (View == null)
            {
                throw new ArgumentNullException(nameof(View));
            }
            if (action == null)
            {
                throw new ArgumentNullException(nameof(action));
            }

            View.FieldValueClick += (s, e) =>
            {
                // FieldValueClick already reports the clicked column, so no hit test is needed,
                // unlike the double-click variants.
                if (!fieldName.IsEmpty() && e.Column.FieldName != fieldName)
                {
                    return;
                }
                var data = (s as LayoutView).GetRow(e.RowHandle);
                action(data);
            };
        }

        public void InitCardCaptionFormat(string captionFieldName)
        {
            if (View == null)
            {
                throw new ArgumentNullException(nameof(View));
            }
            if (captionFieldName == null)
            {
                throw new ArgumentNullException(nameof(captionFieldName));
            }

            // A caption field that is not yet a column is added as one, so the format below always
            // has a column index to point to.
            var column = View.Columns[captionFieldName];
            if (column == null)
            {
                column = View.Columns.AddField(captionFieldName);
            }

            // The placeholder number is the column's absolute index plus two, because the first
            // two format arguments come before the column values: a column at index 3 gives "{5}".
            View.CardCaptionFormat = "{" + (column.AbsoluteIndex + 2) + "}";
        }

        public void InitCardCaptionImage(Func<DataRow, Image> getImageFunc)
        {
            if (View == null)
            {
                throw new ArgumentNullException(nameof(View));
            }
            if (getImageFunc == null)
            {
                throw new ArgumentNullException(nameof(getImageFunc));
            }

            View.CustomCardCaptionImage += (s, e) =>
            {
                // The image callback receives the underlying DataRow of the card being drawn.
                var row = (s as LayoutView).GetDataRow(e.RowHandle);
                e.Image = getImageFunc.Invoke(row);
            };
        }

        public void InitCardImage(string fieldName, Size size, Func<DataRowView, byte[]> getImageDataFunc)
        {
            if (View == null)
            {
                throw new ArgumentNullException(nameof(View));
            }
            if (fieldName.IsEmpty())
            {
                throw new ArgumentNullException(nameof(fieldName));
            }
            if (getImageDataFunc == null)
            {
                throw new ArgumentNullException(nameof(getImageDataFunc));
            }

            // The field must already be a column; unlike the caption format, this method does not
            // add one.
            var column = View.Columns[fieldName];
            if (column == null)
            {
                throw new ArgumentOutOfRangeException(nameof(fieldName));
            }

            // Renaming the field makes the column unbound: a column at absolute index 2 becomes
            // "UnboundType2", and its values come from the handler below.
            column.FieldName = $"{nameof(GridColumn.UnboundType)}{column.AbsoluteIndex}";
            column.UnboundType = UnboundColumnType.Object;
            View.CustomUnboundColumnData += (s, e) =>
            {
                // The handler is attached to the whole view, so it must skip every other unbound
                // column.
                if (e.Column != column)
                {
                    return;
                }

                e.Value = getImageDataFunc.Invoke(e.Row as DataRowView);
            };

            var layoutViewFieldForColumn = column.LayoutViewField;
            LayoutViewField prevField = null;
            // Rearranges the card so the image sits on the left: the first other visible column is
            // moved horizontally after the image field, and each later one is moved vertically
            // under the one before, stacking them to the image's right.
            foreach (LayoutViewColumn layoutViewColumn in View.VisibleColumns.ToList())
            {
                // The image column is itself in VisibleColumns and must not be moved relative to
                // itself.
                if (layoutViewColumn == column)
                {
                    continue;
                }

                if (prevField == null)
                {
                    prevField = layoutViewColumn.LayoutViewField;
                    prevField.Move(new LayoutItemDragController(prevField, layoutViewFieldForColumn, InsertLocation.After, LayoutType.Horizontal));
                }
                else
                {
                    layoutViewColumn.LayoutViewField.Move(new LayoutItemDragController(layoutViewColumn.LayoutViewField, prevField, InsertLocation.After, LayoutType.Vertical));
                    prevField = layoutViewColumn.LayoutViewField;
                }
            }

            // The editor is registered with the grid before being assigned to the column; Squeeze
            // shrinks large pictures to fit without enlarging small ones.
            var repositoryItemPictureEdit = new RepositoryItemPictureEdit();
            View.GridControl.RepositoryItems.Add(repositoryItemPictureEdit);
            repositoryItemPictureEdit.SizeMode = PictureSizeMode.Squeeze;

            column.ColumnEdit = repositoryItemPictureEdit;

            layoutViewFieldForColumn.TextVisible = false;
            layoutViewFieldForColumn.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
            // Equal minimum and maximum sizes fix the image field at exactly the requested size.
            layoutViewFieldForColumn.MaxSize = layoutViewFieldForColumn.MinSize = size;
        }

        public void InitCardMinSize(Size size)
        {
            if (View == null)
            {
                throw new ArgumentNullException(nameof(View));
            }

            View.CardMinSize = size;
        }

        public void InitViewMode(string name)
        {
            if (View == null)
            {
                throw new ArgumentNullException(nameof(View));
            }
            if (name.IsEmpty())
            {
                throw new ArgumentNullException(nameof(name));
            }
            // The name is converted to a LayoutViewMode value by the Parse extension.
            View.OptionsView.ViewMode = name.Parse<LayoutViewMode>();
        }

        protected override void InitView()
        {
            base.InitView();

            // Cards have no column headers, so the header panel is hidden and search goes through
            // the always-visible find panel instead.
            View.OptionsView.ShowHeaderPanel = false;
            View.OptionsFind.AlwaysVisible = true;

            // Only columns visible at this point lose filtering and sorting; columns added later
            // keep their defaults.
            foreach (var c in View.VisibleColumns.ToList())
            {
                var column = (GridColumn)(LayoutViewColumn)c;
                column.OptionsFilter.AllowFilter = false;
                column.OptionsColumn.AllowSort = DefaultBoolean.False;
            }
        }
    }
}
