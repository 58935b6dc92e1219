/*
 * Shows an incoming-call popup and sends its click or timeout to callbacks run through the
 * interactive context. PhoneCallAlertInfo carries the display data, the tag and the callbacks.
 * Init stores that info and wraps its AlertPressed and TimeOutExpired actions in async delegates;
 * it must run before ShowItem, which sets the delay and shows a form whose caption is number and
 * contact name, whose text is the address and whose tag is NotificationData. Each form is placed,
 * wired and sounded before it appears, and closing removes its handlers.
 */
using OblaTec.BW2Browser;
using DevExpress.Skins;
using DevExpress.Utils;
using DevExpress.Utils.Serializing;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Alerter;
using System;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.BW2Client.Extensions;
using DevExpress.XtraLayout.Customization;

namespace Nortavex.Controls.Explorer
{
	public class PhoneCallAlertInfo
	{
		public object NotificationData { get; set; }
		public string CallingNumber { get; set; }
		public string ContactName { get; set; }
		public string AddressName { get; set; }
		public int Delay { get; set; }
		public Image Image { get; set; }
		public Action<object> AlertPressed { get; set; }
		public Action<object> TimeOutExpired { get; set; }
		public Action<object> CallDropped { get; set; }
		public IInteractiveContext Context { get; set; }
		public string SoundFileName { get; set; }
	}
	internal class PhoneCallAlertControl : AlertControl
	{
		PhoneCallAlertInfo alertInfo;
		public bool connected = false;

		readonly Size size = new Size(266, 100);
		const int xOffset = 30;
		const int yOffset = 8;
		const int yOffsetForFirstAlert = 30;

		Func<IInteractive, object, Task> OnTimeOutExpired;
		Func<IInteractive, object, Task> OnAlertPressed;

		public PhoneCallAlertControl()
		{
			this.BeforeFormShow += PhoneCallAlertControl_BeforeFormShow;
			this.FormClosing += PhoneCallAlertControl_FormClosing;
		}

		public void Init(PhoneCallAlertInfo alertInfo)
		{
			this.alertInfo = alertInfo;

			// Wraps the synchronous callback in the async shape that ExecuteAsInteractiveAsync
			// expects; the interactive argument is ignored. Each Init replaces alertInfo, so forms
			// still open use the newest callbacks and context.
			OnTimeOutExpired = async (IInteractive c, object tag) =>
			{
				alertInfo.TimeOutExpired.Invoke(tag);
				await Task.CompletedTask;
			};

			OnAlertPressed = async (IInteractive c, object tag) =>
			{
				alertInfo.AlertPressed.Invoke(tag);
				await Task.CompletedTask;
			};
        }

		private void PhoneCallAlertControl_BeforeFormShow(object sender, AlertFormEventArgs e)
		{
			e.AlertForm.Size = this.size;
			// The offset depends on whether any alert form is already listed. A first form at
			// (1000, 700) moves to (970, 670); a later one moves to (970, 692).
			e.Location = new Point(e.AlertForm.Location.X - xOffset, e.AlertForm.Location.Y - (AlertFormList.Count == 0 ? yOffsetForFirstAlert : yOffset));
			e.AlertForm.StickBorderLength = 0;

			e.AlertForm.Click += PhoneCallAlertControl_Click;
			e.AlertForm.MouseMove += AlertForm_MouseMove;

			if (!string.IsNullOrWhiteSpace(this.alertInfo.SoundFileName))
			{
				this.alertInfo.Context.PlaySoundFile(this.alertInfo.SoundFileName);
			}

		}

		private async void PhoneCallAlertControl_Click(object sender, EventArgs e)
		{
			var alertForm = sender as AlertFormCore;
			// The form is closed before the pressed callback runs, and its tag is read from Info
			// after the close.
			alertForm.Close();

			await alertInfo.Context.ExecuteAsInteractiveAsync(async (i) => await OnAlertPressed(i, alertForm.Info.Tag));
		}

		private async void PhoneCallAlertControl_FormClosing(object sender, AlertFormClosingEventArgs e)
		{
			// Only a timeout runs the timeout callback; every close, whatever its reason, removes
			// the handlers added in BeforeFormShow.
			if (e.CloseReason == AlertFormCloseReason.TimeOut)
			{
				await alertInfo.Context.ExecuteAsInteractiveAsync(async (i) => await OnTimeOutExpired(i, e.AlertForm.Info.Tag));
			}
			e.AlertForm.Click -= PhoneCallAlertControl_Click;
			e.AlertForm.MouseMove -= AlertForm_MouseMove;
		}

		private void AlertForm_MouseMove(object sender, MouseEventArgs e)
		{
			(sender as Form).Cursor = Cursors.Hand;
		}

		public void ShowItem(Form owner)
		{
			AutoFormDelay = alertInfo.Delay;

			AlertInfo info = new AlertInfo(alertInfo.CallingNumber + "\n" + alertInfo.ContactName, alertInfo.AddressName,null, alertInfo.Image, alertInfo.NotificationData);

			this.Show(owner, info);
		}
	}
}
