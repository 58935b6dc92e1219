/*
 * Checks that a request accepts only a bookmark it offered, and keeps no selection after a
 * refusal.
 */
using System;
using System.Collections.Generic;
using Xunit;

namespace Nortavex.Workflows.Tests
{
	public class RequestBookmarkTests
	{
		[Fact]
		public void Only_a_bookmark_of_the_request_can_be_selected()
		{
			var offered = new BookmarkInfo("Approve");
			var request = new RequestBoormarkEventArgs(7, new List<BookmarkInfo> { offered, new BookmarkInfo("Reject") });

			// A separate instance with the same name is refused, so the selection stays unset.
			Assert.Throws<ArgumentException>(() => request.SelectBookmark(new BookmarkInfo("Approve")));
			Assert.Null(request.SelectedBookmark);

			request.SelectBookmark(offered);
			Assert.Same(offered, request.SelectedBookmark);
		}
	}
}
