/*
 * Small tool window placed under the explorer window's menu. It offers a SearchLookUpEdit whose
 * drop-down shows each suggestion as a tile with its caption and parent caption. Picking a
 * suggestion asks the explorer form to show that item's view. The window disposes itself on
 * Escape, after any change of value, and when focus leaves both the box and its drop-down.
 * Disposing the window also disposes its interactive context.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using DevExpress.XtraGrid.Views.Tile;
using Nortavex.Controls.Helpers;
using System.Reflection;
using DevExpress.XtraBars.Navigation;
using DevExpress.XtraEditors.Controls;
using System.Collections;
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Controls.Explorer
{
    public class SearchView : XtraForm, ISearchView
    {
        private const int FormWidth = 300;
        private const int FormHeight = 52;
        private const int TileHeight = 45;

        /// <summary>
        /// Интерактивный контекст.
        /// </summary>
        protected IInteractiveContext InteractiveContext { get; }

        private string caption;
        private IEnumerable<SearchItem> suggestions;

        private SearchLookUpEdit searchBox;
        private ExplorerForm mainForm;

        public SearchView()
        {
            InteractiveContext = ContainerFactory.GetItem<IInteractiveContext>();
        }
        public void Init(string caption, IEnumerable<SearchItem> suggestions)
        {
            InteractiveContext.SetComponent(this);

            Disposed += (s, e) => { InteractiveContext.Dispose(); };

            this.caption = caption;
            this.suggestions = suggestions;

            // The first ExplorerForm found among the open forms becomes the anchor, and both
            // GetFormLocation and OnEditValueChanged rely on it.
            foreach (var form in System.Windows.Forms.Application.OpenForms)
            {
                if (form is ExplorerForm explorerForm)
                {
                    mainForm = explorerForm;
                    break;
                }
            }

            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            ControlBox = false;
            // Width is set before GetFormLocation because the location is computed by subtracting
            // the window width from an anchor position.
            Width = FormWidth;
            Height = FormHeight;
            StartPosition = FormStartPosition.Manual;
            Location = GetFormLocation();
            // AddLayoutItem reads caption and suggestions, so both must be assigned above before
            // this call.
            AddLayoutItem(LayoutControlHelper.AddLayoutControl(this));
        }

        private Point GetFormLocation()
        {
            var mainFormLocation = mainForm.Location;
            var mainFormSize = mainForm.Size;
            int posX = mainFormLocation.X + mainFormSize.Width - Width;
            int posY = 0;
            foreach (var control in mainForm.Controls)
            {
                if (control is MainMenuControl mainMenuControl)
                {
                    var rect = mainForm.RectangleToScreen(mainForm.ClientRectangle);
                    // The title bar height is the gap between the client area's screen top and the
                    // form top; for example, a client top of 131 and a form top of 100 give 31.
                    var titleHeight = rect.Top - mainForm.Top;

                    // This places the window just below the menu control. With a 50-pixel menu and
                    // a 31-pixel title bar, posY is 80, so the window overlaps the menu by one
                    // pixel.
                    posY = mainMenuControl.Height + titleHeight - 1;
                    
                    var searchButton = mainMenuControl.Buttons.Where(button => button.Alignment == NavButtonAlignment.Right).FirstOrDefault();
                    // The button's layout info is read through reflection from the non-public
                    // ViewInfo property of NavButton.
                    var viewinfo = (TileNavButtonViewInfo)(typeof(NavButton).GetProperty("ViewInfo", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(searchButton));
                    // This aligns the window's right edge with the first right-aligned menu
                    // button. For example, a button at X 900 that is 40 wide, with a 300-wide
                    // window, gives posX 640.
                    posX = viewinfo.Location.X - Width + viewinfo.Size.Width;
                    break;
                }
            }
            
            return new Point(mainFormLocation.X + posX, mainFormLocation.Y + posY);
        }

        private void AddLayoutItem(LayoutControl layoutControl)
        {
            LayoutControlGroup group = layoutControl.AddGroup();
            group.GroupBordersVisible = false;
            LayoutControlItem layoutControlItem = group.AddItem(caption, new SearchLookUpEdit());
            searchBox = (SearchLookUpEdit)layoutControlItem.Control;
            // Suggestions are shown as tiles bound to their Caption and ParentCaption members. An
            // empty NullText leaves the box blank until something is chosen.
            searchBox.Properties.PopupViewType = GridLookUpViewType.TileView;
            searchBox.Properties.DataSource = suggestions;
            searchBox.Properties.NullText = string.Empty;
            searchBox.EditValueChanged += OnEditValueChanged;
            searchBox.LostFocus += OnSearchLostFocus;
            searchBox.KeyDown += OnSearchKeyDown;
            searchBox.Popup += SearchBox_Popup;

            var view = (TileView)searchBox.Properties.PopupView;
            // Only the tile height changes, to TileHeight; the tile width keeps the view's
            // default.
            view.OptionsTiles.ItemSize = new Size(view.OptionsTiles.ItemSize.Width, TileHeight);
            view.Columns.AddVisible("Caption");
            view.Columns.AddVisible("ParentCaption");

            var captionImageElement = new TileViewItemElement()
            {
                Column = view.Columns["Caption"],
                TextAlignment = TileItemContentAlignment.TopLeft
            };
            captionImageElement.Appearance.Normal.FontStyleDelta = FontStyle.Bold;
            captionImageElement.Appearance.Normal.FontSizeDelta = 2;

            var parentElement = new TileViewItemElement()
            {
                Column = view.Columns["ParentCaption"],
                TextAlignment = TileItemContentAlignment.BottomLeft
            };
            view.TileTemplate.Add(captionImageElement);
            view.TileTemplate.Add(parentElement);
        }

        private void SearchBox_Popup(object sender, EventArgs e)
        {
            searchBox.GetPopupEditForm().Deactivate += OnSearchDeactivate;
        }

        private void OnSearchDeactivate(object sender, EventArgs e)
        {
            // Deactivate and LostFocus together close the window whichever part loses focus. This
            // handler covers the case where the drop-down is open, and OnSearchLostFocus covers
            // the case where it is closed.
            if (searchBox.IsPopupOpen)
            {
                this.Dispose();
            }
        }

        private void OnSearchKeyDown(object sender, KeyEventArgs e)
        {
            if(e.KeyCode == Keys.Escape)
            {
                this.Dispose();
            }
        }

        private void OnSearchLostFocus(object sender, EventArgs e)
        {
            if (!searchBox.IsPopupOpen)
            {
                this.Dispose();
            }
        }

        private void OnEditValueChanged(object sender, EventArgs e)
        {
            // Only a SearchItem value opens a view. The window is disposed in every case, so any
            // other value change also closes it.
            if(sender is SearchLookUpEdit searchBox && searchBox.EditValue is SearchItem item)
            {
                searchBox.Text = item.Caption;
                var id = item.ViewId;
                mainForm.ShowView(id);
            }
            this.Dispose();
        }

        /// <summary>
        /// Explicit interface member, so callers going through ISearchView get the form's modeless
        /// Show.
        /// </summary>
        void ISearchView.Show()
        {
            this.Show();
        }
    }
}
