/*
 * Shows user notifications as a column of cards in the notification center. Init stores the view
 * info. GetControl then stores the interactive context and count callback, subscribes to the
 * info's refresh events and loads the items; OnLoad builds the card control, bar and card actions
 * and loads again. Every load fetches items through the info's loader inside the interactive
 * context and reports their count; the card model is replaced via SafeInvoke only once the card
 * control is initialized.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Skin;
using DevExpress.XtraGrid.Views.Layout;
using System;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Helpers;
using Nortavex.Controls.ListOfItems;

namespace Nortavex.Controls.Explorer.NotificationCenter.UserNotifications
{
    internal class UserNotificationsNotificationView : NotificationViewBase, IUserNotificationsNotificationView
    {
        private readonly Color borderColor = Color.FromArgb(155, 185, 0);
        private readonly Size cardMinSize = new Size (266, 20);
        private UserNotificationsNotificationViewInfo info;
        private IInteractiveContext interactiveContext;

        public UserNotificationsNotificationView(INotificationCardView cardView, ISkin skin) : base(cardView, skin) { }

        public NotificationViewInfo Info => info;

        /// <summary>
        /// Must run before GetControl or OnLoad, both of which dereference info.
        /// </summary>
        public void Init(UserNotificationsNotificationViewInfo info)
        {
            this.info = info;
        }

        /// <summary>
        /// The context is stored before the first load because RefreshItems and the click handler
        /// use it; the count callback goes into the inherited field.
        /// </summary>
        public async Task<Control> GetControl(IInteractiveContext interactiveContext, Action<int> changeCountAction)
        {
            Text = info.Text;
            this.interactiveContext = interactiveContext;
            this.changeCountAction = changeCountAction;

            // Each call adds another subscription, so calling GetControl twice doubles the
            // refreshes; both handlers are removed in Dispose.
            info.OnRefreshItems += RefreshItemsHandler;
            // The inherited RemoveViewItemIfExists runs for each RefreshItem(id) raised on the
            // info.
            info.OnRefreshItem += RemoveViewItemIfExists;

            // Before OnLoad has initialized the card control, this load only reports the count.
            await RefreshItems();

            return this;
        }

        /// <summary>
        /// The card view is initialized here, so the load at the end is the one that binds the
        /// model.
        /// </summary>
        protected override async void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // The border colour is set before Init, ahead of any card painting.
            cardView.SetBorderColor(borderColor);

            // CardViewInit is passed as the callback that adds the columns, the minimum card size
            // and the click action.
            cardView.Init(skin, skin.FormSkin.BackColor, CardViewInit);
            var card = cardView.Control;
            card.Dock = DockStyle.Fill;
            card.Parent = this;

            InitBar(Info.EditSwitchText, info.SelectAllButtonText);

            // The Text field is configured as the card's option view, and the Subject field
            // carries the context button and item actions.
            CardViewHelper.InitCardOptionsView(cardView, nameof(NotificationViewItem.Text));
            CardViewHelper.InitCardActions(cardView, interactiveContext, info.ContextButtonImage, nameof(NotificationViewItem.Subject), info.ItemActions);

            // Second load, now that the card control exists, so the model is actually assigned.
            await RefreshItems();
        }

        /// <summary>
        /// Column view mode with two empty-captioned columns: bold Subject first, then plain Text.
        /// </summary>
        private void CardViewInit()
        {
            cardView.InitViewMode(LayoutViewMode.Column.ToString());

            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FontStyleName = FontStyle.Bold.ToString(),
                FieldName = nameof(NotificationViewItem.Subject)
            });

            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = nameof(NotificationViewItem.Text)
            });

            cardView.InitCardMinSize(cardMinSize);

            // Clicking a Subject value opens that row through the interactive context.
            cardView.AddFieldValueClickAction(nameof(NotificationViewItem.Subject), async (row) =>
            {
                await interactiveContext.ExecuteAsInteractiveAsync(async (i) => await OpenItem(i, row as NotificationViewItem));
            });
        }

        private async Task OpenItem (IInteractive interactive, NotificationViewItem row)
        {
            // In edit mode, clicks on a subject do not open the item.
            if (!cardView.EditMode)
            {
                await info.OpenItemAction(interactive, row);
            }
        }

        /// <summary>
        /// The async void wrapper lets RefreshItems serve as an Action event handler.
        /// </summary>
        private async void RefreshItemsHandler()
        {
            await RefreshItems();
        }

        private async Task RefreshItems ()
        {
            // ExecuteAsInteractiveAsync supplies the IInteractive that the loader needs.
            await interactiveContext.ExecuteAsInteractiveAsync(async (i) =>
            {
                var model = await info.GetNotificationViewItemsFunc(i);
                // Materialized once, so the reported count and the bound model use the same list.
                var item = model.ToList();
                // ToList never returns null, so this is the list size; for example, 3 loaded items
                // report 3.
                changeCountAction(item?.Count ?? 0);
                // Before OnLoad initializes the card view, only the count is updated.
                if (cardView.IsControlInitialized)
                {
                    this.SafeInvoke(c => cardView.Model = item);
                }
            });
        }

        /// <summary>
        /// Removes both handlers added in GetControl, so later refresh calls on the info no longer
        /// reach this disposed view.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                info.OnRefreshItem -= RemoveViewItemIfExists;
                info.OnRefreshItems -= RefreshItemsHandler;
            }
            base.Dispose(disposing);
        }
    }
}
