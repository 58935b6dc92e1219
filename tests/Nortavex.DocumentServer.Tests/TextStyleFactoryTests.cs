/*
 * Checks that TextStyleFactory turns CSS blocks into styles keyed by selector, filling in the
 * given default font and size where a block leaves them out.
 */
using System.Drawing;
using Xunit;

namespace Nortavex.DocumentServer.Tests
{
	public class TextStyleFactoryTests
	{
		[Fact]
		public void Css_blocks_become_styles_named_by_their_selector()
		{
			// Arial and 10 are the defaults: "p" keeps Arial, and ".title" keeps size 10.
			var styles = TextStyleFactory.ParseCss(
				"p { font-size: 12px; color: #FF0000; }\n.title { font-family: Verdana; font-weight: bold; text-align: Justify; color: rgb(0,0,255); text-indent: 20px; }",
				"Arial", 10);

			Assert.Equal(new[] { "p", ".title" }, styles.Keys);
			Assert.Equal("Arial", styles["p"].FontName);
			Assert.Equal(12f, styles["p"].FontSize);
			Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), styles["p"].Color.ToArgb());
			var title = styles[".title"];
			Assert.Equal("Verdana", title.FontName);
			Assert.Equal(10f, title.FontSize);
			Assert.True(title.Bold);
			// Justify comes out as alignment value 2, and a 20px indent as 20.
			Assert.Equal(2, title.TextAlign);
			Assert.Equal(20, title.TextIndent);
			Assert.Equal(Color.FromArgb(0, 0, 255).ToArgb(), title.Color.ToArgb());
		}

		[Fact]
		public void Font_size_or_indent_given_by_a_keyword_keeps_the_default()
		{
			// Keyword values cannot be read as numbers, so the size stays at the default and the
			// indent stays null, while the colour is still read.
			var styles = TextStyleFactory.ParseCss("p { font-size: medium; text-indent: inherit; color: #FF0000; }", "Arial", 10);

			Assert.Equal(10f, styles["p"].FontSize);
			Assert.Null(styles["p"].TextIndent);
			Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), styles["p"].Color.ToArgb());
		}

		[Fact]
		public void No_default_css_gives_one_paragraph_style_with_the_default_font()
		{
			// With no CSS a single style named DefaultStyleName is made from the given font and
			// size.
			var styles = TextStyleFactory.ParseDefaultCss(null, "Arial", 9);

			var style = Assert.Single(styles).Value;
			Assert.Equal(TextStyleFactory.DefaultStyleName, style.Name);
			Assert.Equal("Arial", style.FontName);
			Assert.Equal(9f, style.FontSize);
		}
	}
}
