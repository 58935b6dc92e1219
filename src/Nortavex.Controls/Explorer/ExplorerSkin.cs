/*
 * Holds three explorer UI helpers. ExplorerSkin is a do-nothing base whose virtual hooks a derived
 * skin can override. NavigationBarPeekFormProvider builds a borderless two-column grid that lists
 * the items of the nav bar group whose caption matches a navigation bar item, with one row per
 * link showing its small image and caption. A row click first calls the callback given when the
 * grid was built and then clicks the item's first link. PhoneCallAlert wraps one
 * PhoneCallAlertControl with its close and pin buttons hidden, shows call alerts through it, and
 * closes a shown alert by matching its tag.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Security.Cryptography;
using System.Windows.Forms;
using DevExpress.XtraBars;
using DevExpress.Utils;
using DevExpress.XtraEditors.Repository;
using DevExpress.Skins;
using DevExpress.Skins.XtraForm;

namespace Nortavex.Controls.Explorer
{
    public class ExplorerSkin : IExplorerSkin
    {
        #region Skin
        
        /// <summary>
        /// The base skin supplies no form painter, so callers get null unless a derived skin
        /// overrides this.
        /// </summary>
        public virtual FormPainter GetFormPainter(Control owner, ISkinProvider provider)
        {
            return null;
        }
        /// <summary>
        /// Empty by default, so the status bar is left as it is unless a derived skin overrides
        /// this.
        /// </summary>
        public virtual void OnRefreshStatusBarItems(Bar statusBar)
        {
        }
        #endregion
    }

    internal class NavigationBarPeekFormProvider
    {
	    const int RowHeight = 25;
	    const int PanelWidth = 260;
	    const int ImageSize = 32;
	    const int Padding = 2;

        /// <summary>
        /// Shared by every grid this provider builds; each call to GetPeekFormContent replaces it,
        /// so rows clicked in any of those grids run the most recent callback.
        /// </summary>
        Action OnClick;

	    public DevExpress.XtraGrid.GridControl GetPeekFormContent(DevExpress.XtraBars.Navigation.NavigationBarItem item,DevExpress.XtraNavBar.NavGroupCollection groups, Action onClick)
        {
            // Groups are matched by caption text. With no match the method returns null, and
            // SingleOrDefault throws if two groups share the caption.
            DevExpress.XtraNavBar.NavBarGroup group = groups.Where(x => x.Caption == item.Text).SingleOrDefault();
            if (group == null) return null;

            OnClick = onClick;

            DevExpress.XtraGrid.GridControl control = new DevExpress.XtraGrid.GridControl();
            DevExpress.XtraGrid.Views.BandedGrid.AdvBandedGridView bandedGridView = new DevExpress.XtraGrid.Views.BandedGrid.AdvBandedGridView();
            DevExpress.XtraGrid.Views.BandedGrid.GridBand gridBand = new DevExpress.XtraGrid.Views.BandedGrid.GridBand();
            DevExpress.XtraGrid.Views.BandedGrid.BandedGridColumn colImage = new DevExpress.XtraGrid.Views.BandedGrid.BandedGridColumn();
            DevExpress.XtraEditors.Repository.RepositoryItemPictureEdit repositoryItemPictureEdit = new DevExpress.XtraEditors.Repository.RepositoryItemPictureEdit();
            DevExpress.XtraGrid.Views.BandedGrid.GridBand gridBand2 = new DevExpress.XtraGrid.Views.BandedGrid.GridBand();
            DevExpress.XtraGrid.Views.BandedGrid.BandedGridColumn colCaption = new DevExpress.XtraGrid.Views.BandedGrid.BandedGridColumn();
            DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit repositoryItemButtonEdit = new DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit();
            // Each row is a NavBarItem taken from the group's links; the columns below bind to its
            // SmallImage and Caption properties by name.
            control.DataSource = group.ItemLinks.Select(x => x.Item).ToList();
            control.MainView = bandedGridView;
            control.Name = "gridControl";
            control.RepositoryItems.AddRange(new DevExpress.XtraEditors.Repository.RepositoryItem[] {repositoryItemPictureEdit,repositoryItemButtonEdit});
            control.ShowOnlyPredefinedDetails = true;
            // The grid is sized to fit every row, since scrolling is turned off below. For
            // example, 4 links give a height of (25 + 2) * 4 = 108 pixels at a width of 260.
            control.Size = new System.Drawing.Size(PanelWidth, (RowHeight + Padding) * group.ItemLinks.Count);
            control.TabIndex = 0;
            control.Cursor = Cursors.Hand;
            control.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] { bandedGridView });

            bandedGridView.Bands.AddRange(new DevExpress.XtraGrid.Views.BandedGrid.GridBand[] { gridBand,gridBand2 });
            bandedGridView.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
            bandedGridView.Columns.AddRange(new DevExpress.XtraGrid.Views.BandedGrid.BandedGridColumn[] { colImage, colCaption });
            bandedGridView.GridControl = control;
            bandedGridView.Name = "gridView";
            bandedGridView.OptionsBehavior.Editable = false;
            bandedGridView.OptionsFind.AllowFindPanel = false;
            bandedGridView.OptionsView.ColumnAutoWidth = true;
            bandedGridView.OptionsView.ShowBands = false;
            bandedGridView.OptionsView.ShowColumnHeaders = false;
            bandedGridView.OptionsView.ShowGroupPanel = false;
            bandedGridView.OptionsView.ShowHorizontalLines = DevExpress.Utils.DefaultBoolean.True;
            bandedGridView.OptionsView.ShowIndicator = false;
            bandedGridView.OptionsView.ShowVerticalLines = DevExpress.Utils.DefaultBoolean.True;
            bandedGridView.OptionsSelection.EnableAppearanceFocusedRow = false;
            bandedGridView.OptionsSelection.EnableAppearanceHotTrackedRow = DevExpress.Utils.DefaultBoolean.False;
            // No scroll bars, so rows beyond the computed height would not be reachable.
            bandedGridView.ScrollStyle = DevExpress.XtraGrid.Views.Grid.ScrollStyleFlags.None;
            bandedGridView.RowHeight = RowHeight;
            bandedGridView.RowClick += OnRowClick;

            gridBand.Columns.Add(colImage);
            gridBand.Name = "gridBand1";
            gridBand.OptionsBand.AllowSize = false;
            gridBand.OptionsBand.FixedWidth = true;
            gridBand.VisibleIndex = 0;
            // The image band is fixed at 32 pixels and the caption band takes the other 228, so
            // together they fill the 260-pixel panel.
            gridBand.Width = ImageSize;
            colImage.ColumnEdit = repositoryItemPictureEdit;
            colImage.FieldName = "SmallImage";
            colImage.Name = "colImage";
            colImage.OptionsColumn.AllowEdit = false;
            colImage.OptionsColumn.AllowFocus = false;
            colImage.RowCount = 1;
            colImage.Visible = true;
            colImage.Width = ImageSize;
            repositoryItemPictureEdit.Name = "repositoryItemPictureEdit";
            repositoryItemPictureEdit.Padding = new System.Windows.Forms.Padding(2);
            repositoryItemPictureEdit.PictureInterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
            repositoryItemPictureEdit.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Squeeze;

            gridBand2.Columns.Add(colCaption);
            gridBand2.Name = "gridBand2";
            gridBand2.VisibleIndex = 1;
            gridBand2.Width = PanelWidth - ImageSize;
            colCaption.FieldName = "Caption";
            colCaption.Name = "colName";
            colCaption.OptionsColumn.AllowEdit = false;
            colCaption.OptionsColumn.AllowFocus = false;
            colCaption.Visible = true;
            colCaption.Width = PanelWidth - ImageSize;
            colCaption.ColumnEdit = repositoryItemButtonEdit;
            repositoryItemButtonEdit.Name = "repositoryItemButtonEdit";
            // With the text editor hidden, the caption shows as plain text rather than as an
            // editable box.
            repositoryItemButtonEdit.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor;
            repositoryItemButtonEdit.AllowHtmlDraw = DevExpress.Utils.DefaultBoolean.False;
            return control;
        }

	    /// <summary>
	    /// Acts on the focused row, not on the clicked row handle. Nothing happens when the row is
	    /// not a NavBarItem or the item has no links; otherwise the stored callback runs before the
	    /// first link is clicked.
	    /// </summary>
	    void OnRowClick(object sender, DevExpress.XtraGrid.Views.Grid.RowClickEventArgs e)
        {
            DevExpress.XtraGrid.Views.BandedGrid.AdvBandedGridView view = sender as DevExpress.XtraGrid.Views.BandedGrid.AdvBandedGridView;
            if (view == null) return;

            DevExpress.XtraNavBar.NavBarItem item = view.FocusedRowObject as DevExpress.XtraNavBar.NavBarItem;
            if (item == null) return;
            if (!item.Links.Any()) return;
            DevExpress.XtraNavBar.NavBarItemLink link = item.Links.First();

            OnClick();
            link.PerformClick();
        }
}

    public class PhoneCallAlert
    {
	    readonly PhoneCallAlertControl alertControl;

        /// <summary>
        /// The control is created once here and reused for every call alert this wrapper shows or
        /// closes.
        /// </summary>
        public PhoneCallAlert()
        {
            alertControl = new PhoneCallAlertControl();

            alertControl.ShowCloseButton = false;
            alertControl.ShowPinButton = false;
        }

	    public void Show(PhoneCallAlertInfo info)
	    {
		    if (alertControl == null)
			    return;

		    alertControl.Init(info);
			// Shown with no owner form.
			alertControl.ShowItem(null);
        }

        /// <summary>
        /// Closes the first open alert form whose tag equals notificationData and returns that tag;
        /// static Equals also matches when both are null. Returns null when no form matches, so a
        /// null result cannot tell a null tag apart from no match.
        /// </summary>
        public object Close(object notificationData)
        {
            if (alertControl == null)
                return null;

            foreach (DevExpress.XtraBars.Alerter.AlertForm alert in alertControl.AlertFormList)
            {
                if (Equals(alert.Info.Tag, notificationData))
                {
                    alert.Close();
                    // Returns right after the close, so the loop does not go on over the form
                    // list.
                    return alert.Info.Tag;
                }
            }

            return null;
        }
    }
}
