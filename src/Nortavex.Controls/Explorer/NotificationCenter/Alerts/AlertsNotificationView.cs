/*
 * Shows alert notifications as red-bordered cards with show-detail and close actions. Init stores
 * the view info, and GetControl stores the interactive context and count callback, subscribes to
 * the info's bulk refresh event and loads once. OnLoad then builds the card control, the bar and
 * the item actions, and loads again. RefreshItems runs the info's loader inside the interactive
 * context, reports the item count and, once the card control is initialised, binds the list on the
 * UI thread. Dispose drops the refresh subscription.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Skin;
using DevExpress.XtraGrid.Views.Layout;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Helpers;
using Nortavex.Controls.ListOfItems;

namespace Nortavex.Controls.Explorer.NotificationCenter.Alerts
{
    /// <summary>
    /// Card view for alerts, red-bordered, with its own show-detail and close actions.
    /// </summary>
    internal class AlertsNotificationView : NotificationViewBase, IAlertsNotificationView
    {
        /// <summary>
        /// Minimum card size, passed to the card view in CardViewInit.
        /// </summary>
        private readonly Size cardMinSize = new Size (266, 20);
        /// <summary>
        /// Red border colour, set on the card view in OnLoad before it is initialised.
        /// </summary>
        private readonly Color borderColor = Color.FromArgb(238, 60, 59);
        private AlertsNotificationViewInfo info;
        private IInteractiveContext interactiveContext;

        public AlertsNotificationView(INotificationCardView cardView, ISkin skin) : base(cardView, skin) { }

        public NotificationViewInfo Info => info;

        public void Init(AlertsNotificationViewInfo info)
        {
            this.info = info;
        }

        /// <summary>
        /// Must run before the control loads, because OnLoad, RefreshItems and the item actions use
        /// the context and count callback stored here.
        /// </summary>
        public async Task<Control> GetControl(IInteractiveContext interactiveContext, Action<int> changeCountAction)
        {
            Text = info.Text;
            this.interactiveContext = interactiveContext;
            this.changeCountAction = changeCountAction;

            // Alerts do not subscribe to single-item refresh; the refresh handler is removed in
            // Dispose.
            info.OnRefreshItems += RefreshItemsHandler;

            // The count is reported here, but the model stays unbound because the card control is
            // not initialised yet.
            await RefreshItems();

            return this;
        }

        protected override async void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            cardView.SetBorderColor(borderColor);

            // CardViewInit is passed as the callback that defines the columns, the minimum size
            // and the Subject click.
            cardView.Init(skin, skin.FormSkin.BackColor, CardViewInit);
            var card = cardView.Control;
            card.Dock = DockStyle.Fill;
            card.Parent = this;

            // Info and info refer to the same stored object.
            InitBar(Info.EditSwitchText, info.SelectAllButtonText);
            CardViewHelper.InitCardOptionsView(cardView, nameof(NotificationViewItem.Text));
            // Assumes the concrete CardView type; another implementation makes this null.
            var view = (cardView as ListOfItems.Card.CardView).View;
            var itemActions = new List<ItemActionInfo<NotificationViewItem>>
            {
                new ItemActionInfo<NotificationViewItem> { Text = info.ItemShowDetailActionInfo.Text, Image = info.ItemShowDetailActionInfo.Image, Action=
                    async (interactive, item) =>
                    {
                        await info.ItemShowDetailActionInfo.Action(interactive, item);
                    }
                },
                new ItemActionInfo<NotificationViewItem> { Text = info.ItemCloseActionInfo.Text, Image = info.ItemCloseActionInfo.Image, Action=
                    async (interactive, item) =>
                    {
                        await info.ItemCloseActionInfo.Action(interactive, item);
                        // Only the grid row is removed and no reload runs, so the rest of the list
                        // stays as it is until the next refresh.
                        view.DeleteRow(view.FocusedRowHandle);
                        // Count comes from the model after the deletion, or 0 when the model is
                        // not an ICollection.
                        changeCountAction((cardView.Model as System.Collections.Generic.ICollection<NotificationViewItem> )?.Count ?? 0);
                    }
                },
            };
            CardViewHelper.InitCardActions(cardView, interactiveContext, info.ContextButtonImage, nameof(NotificationViewItem.Subject), itemActions);

            // Second load, now that the card control exists, so the list is actually bound to the
            // cards.
            await RefreshItems();
        }

        /// <summary>
        /// As an async void event handler, any exception from RefreshItems is not passed back to
        /// whatever raised OnRefreshItems.
        /// </summary>
        private async void RefreshItemsHandler()
        {
            await RefreshItems();
        }

        private async Task RefreshItems()
        {
            await interactiveContext.ExecuteAsInteractiveAsync(async (i) =>
            {
                var model = await info.GetNotificationViewItemsFunc(i);
                var item = model.ToList();
                // The count is sent even when the control is not initialised. For example, a load
                // of 3 items gives 3 to the callback whether or not the cards exist.
                changeCountAction(item.Count);
                if (cardView.IsControlInitialized)
                {
                    // SafeInvoke keeps the model assignment on the UI thread.
                    this.SafeInvoke(c => cardView.Model = item);
                }
            });
        }

        /// <summary>
        /// Sets up a column layout with a bold Subject field above a Text field, both without
        /// captions. A click on a Subject value opens the item through the interactive context.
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

            cardView.AddFieldValueClickAction(nameof(NotificationViewItem.Subject), async (row) =>
            {
                // The row is cast with as, so a row that is not a NotificationViewItem reaches
                // OpenItem as null.
                await interactiveContext.ExecuteAsInteractiveAsync(async (i) => await OpenItem (i, row as NotificationViewItem));
            });
        }

        /// <summary>
        /// Clicks are ignored while editing.
        /// </summary>
        private async Task OpenItem (IInteractive interactive, NotificationViewItem row)
        {
            if (!cardView.EditMode)
            {
                await info.OpenItemAction(interactive, row);
            }
        }

        /// <summary>
        /// Removes only the bulk refresh handler, since the single-item refresh event was never
        /// subscribed in this class.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                info.OnRefreshItems -= RefreshItemsHandler;
            }
            base.Dispose(disposing);
        }
    }
}
