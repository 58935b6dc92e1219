/*
 * Shows one notification popup for an AlertViewItem and sends what happens to it back through the
 * interactive context. Init must run first: it stores the context and item, sets text colors and
 * the auto-close delay, and hooks form showing and closing. ShowItem then records how many alerts
 * are shown and displays the popup. Before the form appears it is placed, styled and given a click
 * handler, and the first alert also plays a sound. A click outside the buttons runs the open
 * action and closes the form, and each closing runs the shown action.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using DevExpress.XtraBars.Alerter;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraLayout;
using DevExpress.XtraSpellChecker;
using Nortavex.BW2Client.Extensions;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Controls.Explorer
{
	internal class AlertView : AlertControl
	{
		private const int LocationXYOffset = -30;
		private const int VerticalAlertFormShift = -8;

		private IInteractiveContext interactiveContext;
		private int countOfShownItems;

		private readonly Size size = new Size(266, 100);

		private readonly Color backColor = Color.FromArgb(140, 144, 5);
		private readonly Color foreColor = Color.White;

		public AlertViewItem Item { get; private set; }

		public long ViewItemHashCode => this.Item?.ViewItemHashCode ?? 0;

		public void Init(IInteractiveContext interactiveContext, AlertViewItem item)
		{
			this.interactiveContext = interactiveContext;
			this.Item = item;

			AppearanceText.ForeColor = this.foreColor;
			AppearanceCaption.ForeColor = this.foreColor;
			this.AllowHotTrack = false;
			// The auto-close delay comes from the item, so Item must be assigned before this line.
			this.AutoFormDelay = this.Item.DelayInMilliseconds;

			BeforeFormShow += OnAlertViewBeforeFormShow;

			FormClosing += async (s, e) =>
			{
				// Runs on every FormClosing event, whatever the reason, and passes the
				// notification id to the item's shown action.
				await this.interactiveContext.ExecuteAsInteractiveAsync(async (i) => await this.Item.OnShownItemAction(i, this.Item.UserNotificationId));
            };
		}

		private async void Core_MouseClick(object sender, MouseEventArgs e)
		{
			// A click that lands on one of the form's buttons is left to that button and runs no
			// action.
			foreach (AlertButton ab in (sender as AlertForm).Buttons)
			{
				if (ab.Bounds.Contains(e.Location))
					return;
			}

			await this.interactiveContext.ExecuteAsInteractiveAsync(async (i) => await this.Item.OnOpenItemAction(i, this.Item.UserNotificationId));

			AlertForm alertForm = (AlertForm)sender;
			// FormClosing is raised here with UserClosing before the form is closed, so the
			// handler set up in Init runs the shown action after the open action.
			this.RaiseFormClosing(new AlertFormClosingEventArgs(alertForm, AlertFormCloseReason.UserClosing));
			alertForm.Close();
		}

		private void OnAlertViewBeforeFormShow(object sender, AlertFormEventArgs e)
		{
			// Only when exactly one alert is shown does the form move 30 left and 30 up and play
			// the item's sound. A form at (1000, 700) moves to (970, 670); with any other count it
			// moves to (970, 692).
			if (this.countOfShownItems == 1)
			{
				e.Location = new Point(e.AlertForm.Location.X + LocationXYOffset, e.AlertForm.Location.Y + LocationXYOffset);

				if (!this.Item.SoundFileName.IsEmpty())
				{
					this.interactiveContext.PlaySoundFile(this.Item.SoundFileName);
				}
			}
			else
			{
				e.Location = new Point(e.AlertForm.Location.X + LocationXYOffset, e.AlertForm.Location.Y + VerticalAlertFormShift);
			}

			e.AlertForm.Size = this.size;
			e.AlertForm.FormBorderStyle = FormBorderStyle.None;
			e.AlertForm.BackColor = backColor;
			e.AlertForm.StickBorderLength = 0;
			e.AlertForm.MouseClick += Core_MouseClick;
		}

		public void ShowItem(Form owner, int countOfShownItems)
		{
			AlertInfo info = new AlertInfo(Item.Caption, Item.Text,null, Item.Image, null, true);
			// Stored before Show so that OnAlertViewBeforeFormShow, which reads it, sees this
			// call's count.
			this.countOfShownItems = countOfShownItems;
			this.Show(owner, info);
		}
	}

	public class AlertViewItem
	{
		public long UserNotificationId { get; set; }
		public ItemUniqueId? UserNotificationItemId { get; set; }

		public int DelayInMilliseconds { get; set; }
		public string Caption { get; set; }
		public string Text { get; set; }
		public Image Image { get; set; }
		public string SoundFileName { get; set; }
		public Func<IInteractive, long, Task> OnShownItemAction { get; set; }
		public Func<IInteractive, long, Task> OnOpenItemAction { get; set; }

		/// <summary>
		/// Prefers the notification id and falls back to the item id. Ids 0 and 42 give 42, and
		/// when both are missing the result is 0.
		/// </summary>
		public long ViewItemHashCode =>
			this.UserNotificationId != 0
				? this.UserNotificationId
				: (this.UserNotificationItemId?.Id ?? 0);
	}
}
