/*
 * Checks that a list's items hash depends on its elements but not on their order, and that a null
 * list yields a null hash instead of throwing.
 */
using System.Collections.Generic;
using Xunit;

namespace Nortavex.BW2Client.Extensions.Tests
{
    public class CollectionExtensionsTests
    {
        [Fact]
        public void ItemsHashIgnoresOrderButNotContent()
        {
            var first = new List<string> { "a", "b", "c" }.GetItemsHashCode();

            Assert.Equal(first, new List<string> { "c", "a", "b" }.GetItemsHashCode());
            Assert.NotEqual(first, new List<string> { "a", "b", "d" }.GetItemsHashCode());
            Assert.Null(((List<string>)null).GetItemsHashCode());
        }
    }
}
