/*
 * Checks that MoveItem reorders a dictionary of group infos so the key at one index ends up at
 * another. The check reads the resulting order back through the dictionary's key enumeration.
 */
using System.Collections.Generic;
using Nortavex.BW2Client.Extensions.MenuActions;
using Nortavex.Controls.MenuActions.MenuItem;
using Xunit;

namespace Nortavex.Controls.Tests
{
	public class MenuItemExtensionsTests
	{
		[Theory]
		[InlineData(1, 3, "acdb")]
		[InlineData(3, 1, "adbc")]
		[InlineData(2, 0, "cabd")]
		public void Move_item_puts_the_entry_at_the_target_index(int fromIndex, int toIndex, string expected)
		{
			var groups = new Dictionary<string, MenuActionsGroupInfo>();
			foreach (var key in new[] { "a", "b", "c", "d" })
				groups.Add(key, new MenuActionsGroupInfo());

			// Each expected string matches taking the key out and inserting it at the target index
			// of the shortened order, for example 1 to 3 on "abcd" gives "acd" and then "acdb".
			groups.MoveItem(fromIndex, toIndex);

			Assert.Equal(expected, string.Concat(groups.Keys));
		}
	}
}
