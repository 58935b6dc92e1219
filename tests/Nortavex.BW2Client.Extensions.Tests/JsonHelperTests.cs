/*
 * Checks the JSON extension methods. An object holding a list survives serialization and
 * deserialization, null serializes to null, and blank text deserializes to the type's default:
 * null for a class and 0 for an int.
 */
using System.Collections.Generic;
using Xunit;

namespace Nortavex.BW2Client.Extensions.Tests
{
    public class JsonHelperTests
    {
        public class UpdateInfo
        {
            public string Version { get; set; }

            public List<string> Files { get; set; }
        }

        [Fact]
        public void ObjectSurvivesTheRoundTrip()
        {
            var info = new UpdateInfo { Version = "7.2.1.4", Files = new List<string> { "a.zip", "b.zip" } };

            var copy = info.JsonSerialize().JsonDeserialize<UpdateInfo>();

            Assert.Equal("7.2.1.4", copy.Version);
            Assert.Equal(new[] { "a.zip", "b.zip" }, copy.Files);
        }

        [Fact]
        public void NullAndBlankTextStayEmpty()
        {
            Assert.Null(((object)null).JsonSerialize());
            Assert.Null("  ".JsonDeserialize<UpdateInfo>());
            Assert.Equal(0, string.Empty.JsonDeserialize<int>());
        }
    }
}
