/*
 * Checks that a second AddPreview call with the same key leaves exactly one PreviewItemControl
 * anywhere in the control tree, so the repeated key replaces the panel content instead of adding a
 * second one.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Nortavex.Controls.Preview;
using Xunit;

namespace Nortavex.Controls.Tests
{
	public class PreviewControlTests
	{
		[Fact]
		public void Adding_a_preview_again_under_the_same_key_replaces_the_panel_content()
		{
			var preview = new PreviewControl();
			preview.AddPreview("Notes", "Notes", () => new TextBox(), Color.White);

			preview.AddPreview("Notes", "Notes", () => new TextBox(), Color.White);

			Assert.Single(Descendants(preview).OfType<PreviewItemControl>());
		}

		/// <summary>
		/// Walks the tree depth first, yielding each child and then its own descendants, so an item
		/// control nested inside panels is still found.
		/// </summary>
		private static IEnumerable<Control> Descendants(Control control) =>
			control.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(Descendants(c)));
	}
}
