/*
 * Tests the mobile title list: item equality and its DataContract XML shape, including the
 * DefaultedTitleListItem subtype.
 */
using System.IO;
using System.Runtime.Serialization;
using System.Xml.Linq;
using Nortavex.Mobile.Entities;
using Xunit;

namespace Nortavex.Mobile.Tests
{
  public class TitleListTests
  {
    [Fact]
    public void TitleListItem_EqualsByIdWithinTheSameType()
    {
      var list = new TitleList();
      // The overload without a subName leaves it null.
      list.Add(1, "a", 10);
      list.Add(1, "b", "B", 11);

      Assert.Null(list[0].subName);
      // The two items share id 1 but differ in name, subName and modified, so equality and the
      // hash code rest on the id alone.
      Assert.Equal(list[0], list[1]);
      Assert.Equal(list[0].GetHashCode(), list[1].GetHashCode());
      Assert.NotEqual(list[0], new TitleListItem(2, "a", 10));
      // Same id but a different item type is not equal.
      Assert.False(list[0].Equals(new DefaultedTitleListItem(1, "a", null, 10)));
    }

    [Fact]
    public void TitleList_TravelsAsItemsWithDefaultedItems()
    {
      var list = new TitleList { new TitleListItem(1, "a", 10), new DefaultedTitleListItem(2, "b", "B", 11, true) };
      // Round-trips through DataContractSerializer: the root must be "items", every child "item",
      // and no "icon" text may appear anywhere in the XML.
      var serializer = new DataContractSerializer(typeof(TitleList));

      var stream = new MemoryStream();
      serializer.WriteObject(stream, list);
      stream.Position = 0;
      var xml = XDocument.Load(stream);
      Assert.Equal("items", xml.Root.Name.LocalName);
      Assert.All(xml.Root.Elements(), e => Assert.Equal("item", e.Name.LocalName));
      Assert.DoesNotContain("icon", xml.ToString());

      stream.Position = 0;
      var back = (TitleList)serializer.ReadObject(stream);
      Assert.Equal(2, back.Count);
      // The derived item type and its isDefault and subName survive the round trip.
      var defaulted = Assert.IsType<DefaultedTitleListItem>(back[1]);
      Assert.True(defaulted.isDefault);
      Assert.Equal("B", defaulted.subName);
    }
  }
}
