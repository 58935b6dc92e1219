using System.Collections.Generic;
using Nortavex.ObjectModel;
using Xunit;

namespace Nortavex.Foundation.Tests
{
    public class ItemUniqueIdTests
    {
        [Fact]
        public void IdsNamingTheSameItemAreEqual()
        {
            var loaded = new ItemUniqueId(15, 3, "9f1c");
            var fromGrid = new ItemUniqueId(15, 3);
            var set = new HashSet<ItemUniqueId> { loaded };

            Assert.True(loaded == fromGrid);
            Assert.Contains(fromGrid, set);
            Assert.Equal(new ItemUniqueId("ABC-1"), new ItemUniqueId(0, 3, "abc-1"));
        }

        [Fact]
        public void IdsOfDifferentItemsDiffer()
        {
            Assert.NotEqual(new ItemUniqueId(15, 3), new ItemUniqueId(16, 3));
            Assert.NotEqual(new ItemUniqueId(15, 3), new ItemUniqueId(15, 4));
            Assert.NotEqual(new ItemUniqueId(15, 3, "g"), new ItemUniqueId(0, 3, "g"));
        }

        [Fact]
        public void EmptyIdNamesNoItem()
        {
            Assert.True(ItemUniqueId.Empty.IsEmpty);
            Assert.True(new ItemUniqueId(0, 3).IsEmpty);
            Assert.False(new ItemUniqueId("g").IsEmpty);
            Assert.False(ItemUniqueId.Empty == new ItemUniqueId(0, 0));
        }
    }
}
