using System.Collections.Generic;
using Xunit;

namespace Nortavex.DocumentServer.Tests
{
	/// <summary>
	/// Writing a multi-page TIFF needs Image.SaveAdd, which Mono's libgdiplus does not implement;
	/// reading every page (GetAllPages) is covered through ExportImagesToPdf.
	/// </summary>
	public class ImageConversionsTests
	{
		[Fact]
		public void SaveAsMultipageTiff_with_no_input_writes_nothing()
		{
			string output = null;

			ImageConversions.SaveAsMultipageTiff(new List<string>(), ref output);

			Assert.Null(output);
		}
	}
}
