/*
 * Draws a stroke on the signature form's ink panel through simulated mouse moves and checks that
 * it reaches the bitmap the form returns.
 */
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Xunit;

namespace Nortavex.Controls.Tests
{
	public class CaptureSignatureFormTests
	{
		/// <summary>
		/// Calls the protected OnMouseMove by reflection, as if the mouse moved over the panel with
		/// the given button held.
		/// </summary>
		private static void Move(Control panel, MouseButtons button, int x, int y)
		{
			typeof(Control).GetMethod("OnMouseMove", BindingFlags.Instance | BindingFlags.NonPublic)
				.Invoke(panel, new object[] { new MouseEventArgs(button, 0, x, y, 0) });
		}

		[Fact]
		public void A_two_point_stroke_is_drawn_in_the_signature_bitmap()
		{
			LoggedInPortal.Begin();
			using (var form = new CaptureSignatureForm(100, 100))
			{
				var panel = form.Controls.Find("inkPanel", true)[0];
				Move(panel, MouseButtons.Left, 10, 50);
				Move(panel, MouseButtons.Left, 90, 50);
				// This move has no button held. The checked pixel (50,50) lies midway on the line
				// from (10,50) to (90,50).
				Move(panel, MouseButtons.None, 95, 60);

				using (var bitmap = form.GetSignatureBitmap())
				{
					Assert.Equal(Color.Black.ToArgb(), bitmap.GetPixel(50, 50).ToArgb());
				}
			}
		}
	}
}
