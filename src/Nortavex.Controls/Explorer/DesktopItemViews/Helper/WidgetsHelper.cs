/*
 * Holds two presets for a CardView's layout view. The default preset gives an editable
 * multi-column layout with widened cards. The single-record preset gives one read-only card that
 * stretches to fill the view.
 */
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Layout;
using System;
using System.Drawing;
using Nortavex.Controls.ListOfItems.Card;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Helper
{
    internal static class WidgetsHelper
    {
        internal static void SetCardViewDefaultSettings(CardView cardView)
        {
            cardView.View.OptionsView.ViewMode = LayoutViewMode.MultiColumn;
            cardView.View.OptionsBehavior.Editable = true;
            cardView.View.OptionsView.ShowCardCaption = false;
            cardView.View.OptionsFind.AllowFindPanel = false;
            cardView.View.OptionsFind.AlwaysVisible = false;
            // Widens the current minimum card width by a third and keeps the height: a width of
            // 200 becomes 266. Each call widens it again, so repeated calls compound.
            cardView.View.CardMinSize = new Size(Convert.ToInt32(cardView.View.CardMinSize.Width * 1.33), cardView.View.CardMinSize.Height);
            cardView.View.OptionsView.AllowHotTrackFields = false;
            cardView.View.OptionsView.CardsAlignment = CardsAlignment.Near;
            cardView.View.OptionsView.ContentAlignment = ContentAlignment.TopCenter;
        }
        /// <summary>
        /// Turns editing off at both the view and the column level. Callers that need clickable
        /// editors must re-enable AllowEdit on those columns afterwards.
        /// </summary>
        internal static void SetCardViewSingleCardModeSettings(CardView cardView)
        {
            cardView.View.OptionsView.ViewMode = LayoutViewMode.SingleRecord;
            cardView.View.OptionsView.ShowCardCaption = false;
            cardView.View.OptionsView.FocusRectStyle = FocusRectStyle.None;
            cardView.View.OptionsView.AllowHotTrackFields = false;
            cardView.View.OptionsBehavior.ScrollVisibility = ScrollVisibility.Never;
            cardView.View.OptionsBehavior.Editable = false;
            cardView.View.OptionsFind.AllowFindPanel = false;
            cardView.View.OptionsFind.AlwaysVisible = false;
            cardView.View.OptionsSingleRecordMode.StretchCardToViewHeight = true;
            cardView.View.OptionsSingleRecordMode.StretchCardToViewWidth = true;
            foreach (LayoutViewColumn col in cardView.View.Columns)
            {
                //stop item editable
                col.OptionsColumn.AllowEdit = false;
                // Hides every field caption, so each card shows only values.
                col.LayoutViewField.TextVisible = false;

            }
        }
    }
}
