/*
 * On layout, feeds the item's notification text property into the host's text control through the
 * hyper-label helper.
 */
namespace Nortavex.Business.Common.UserNotifications
{
	public class UserNotificationItem : OblaTec.BW2Browser.BusinessObjects.BusinessItem
	{
		const string TextHostControlName = "TextAnyWindowsControl";
		const string PropertyNameForText = "UserNotification_Text";

		protected override void OnLayout()
		{
			base.OnLayout();

			var textHostControl = this.Host[TextHostControlName] as OblaTec.BW2Browser.Controls.AnyWindowsControl;

			// Items whose host lacks that control keep the base layout only.
			if (textHostControl == null)
			{
				return;
			}

			Nortavex.Controls.Helpers.HyperLabelHelper.InitHyperTextControl(textHostControl, this.Properties[PropertyNameForText].ValueAsString);
		}
	}
}
