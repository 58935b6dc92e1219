/*
 * Shows reminder notifications as a column of cards inside a notification center panel. Init
 * stores the view info. GetControl then wires the interactive context, the count callback and the
 * refresh events, and loads the items. OnLoad later builds the card control, bar and actions, and
 * loads again. Every load fetches items through the info's loader inside the interactive context
 * and reports their count; only once the card control is initialized does it also replace the card
 * model via SafeInvoke.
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

namespace Nortavex.Controls.Explorer.NotificationCenter.Reminders
{
    internal class RemindersNotificationView : NotificationViewBase, IRemindersNotificationView
    {
        private readonly Size cardMinSize = new Size (266, 20);
        private readonly Color borderColor = Color.FromArgb(0, 204, 106);
        private RemindersNotificationViewInfo info;
        private IInteractiveContext interactiveContext;

        public RemindersNotificationView(INotificationCardView cardView, ISkin skin) : base(cardView, skin) { }

        public NotificationViewInfo Info => info;

        /// <summary>
        /// Must run before GetControl or OnLoad, both of which dereference info.
        /// </summary>
        public void Init(RemindersNotificationViewInfo info)
        {
            this.info = info;
        }

        /// <summary>
        /// The context is stored before the first load because RefreshItems and the click handlers
        /// use it; the count callback goes into the inherited changeCountAction field.
        /// </summary>
        public async Task<Control> GetControl(IInteractiveContext interactiveContext, Action<int> changeCountAction)
        {
            Text = info.Text;
            this.interactiveContext = interactiveContext;
            this.changeCountAction = changeCountAction;

            // The refresh handler is removed first, so repeated GetControl calls keep a single one.
            info.OnRefreshItems -= OnRefreshItemsRequested;
            info.OnRefreshItems += OnRefreshItemsRequested;
            // RemoveViewItemIfExists is inherited and runs for each RefreshItem(id) raised on the
            // info.
            info.OnRefreshItem += RemoveViewItemIfExists;

            // If the card control is not yet initialized, this load only reports the count; OnLoad
            // loads again after initialization.
            await RefreshItems();

            return this;
        }

        /// <summary>
        /// The card view is initialized here, which is why this method repeats the load at its end.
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

            Visible = true;

            InitBar(Info.EditSwitchText, info.SelectAllButtonText);
            CardViewHelper.InitCardOptionsView(cardView, nameof(NotificationViewItem.Text));
            CardViewHelper.InitCardActions(cardView, interactiveContext, info.ContextButtonImage, nameof(NotificationViewItem.Subject), info.ItemActions);

            // The concrete CardView exposes the underlying LayoutView used to delete rows below.
            var view = (cardView as ListOfItems.Card.CardView).View;

            // DeleteFocusedItem on the info lands here: the focused row is removed, then the
            // remaining count is reported.
            info.OnDeleteFocusedItem += () =>
            {
                view.DeleteRow(view.FocusedRowHandle);
                // The count is taken from the model only when it is an ICollection of
                // NotificationViewItem, otherwise 0; the List set by RefreshItems qualifies.
                changeCountAction((cardView.Model as System.Collections.Generic.ICollection<NotificationViewItem> ) ?.Count ?? 0);
            };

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
                await interactiveContext.ExecuteAsInteractiveAsync(async (i) => await OpenItem (i, row as NotificationViewItem));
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
        private async void OnRefreshItemsRequested()
        {
            await RefreshItems();
        }

        private async Task RefreshItems()
        {
            // ExecuteAsInteractiveAsync supplies the IInteractive that the loader needs.
            await interactiveContext.ExecuteAsInteractiveAsync(async (i) =>
            {
                var model = await info.GetNotificationViewItemsFunc(i);
                // Materialized once, so the reported count and the bound model use the same list.
                var item = model.ToList();
                changeCountAction(item.Count);
                // Before OnLoad initializes the card view, only the count is updated.
                if (cardView.IsControlInitialized)
                {
                    // The model assignment is routed through SafeInvoke on this control.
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
                info.OnRefreshItems -= OnRefreshItemsRequested;
            }
            base.Dispose(disposing);
        }
    }
}
