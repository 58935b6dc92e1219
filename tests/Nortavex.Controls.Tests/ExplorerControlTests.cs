/*
 * Checks that an explorer control with no notification views can show its notification center and
 * be disposed without throwing.
 */
using Nortavex.Controls.Explorer;
using Xunit;

namespace Nortavex.Controls.Tests
{
	public class ExplorerControlTests
	{
		[Fact]
		public void Showing_the_notification_center_without_notification_views_does_not_throw()
		{
			using (var control = new ExplorerControl())
			{
				control.ShowNotificationCenter();
			}
		}
	}
}
