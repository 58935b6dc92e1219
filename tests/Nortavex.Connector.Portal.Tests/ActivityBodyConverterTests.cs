/*
 * Checks that ActivityBodyConverter, with IsPlainText set, turns an RTF body and an HTML body with
 * the same wording into the same plain text. The activity comes from a one-row in-memory table
 * instead of portal data.
 */
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Xunit;

namespace Nortavex.Connector.Portal.Tests
{
    public class ActivityBodyConverterTests
    {
        private sealed class Row : PortalRawDataBase
        {
            public Row(Table table) : base(0, table) { }
        }

        private sealed class Activity : PortalActivityItem
        {
            public Activity(PortalRawDataBase row) : base(row) { }

            // Priority and privacy are looked up in the portal's dimensions, which a test has not.
            protected override Importance ParseImportance(PortalRawDataBase row) => Importance.Normal;

            protected override Sensitivity ParseSensitivity(PortalRawDataBase row) => Sensitivity.Public;
        }

        private static Activity WithBody(string body)
        {
            var t = new Table();
            // Both ID columns are declared as long and set to 0 for the single row. Only the
            // remarks column carries the body.
            var ids = new[] { "Activity_ID", "Activity_BOID" };
            foreach (var id in ids)
                t.Columns.Add(id, DataTypeEnum.tLong);
            t.Columns.Add("Activity_Remarks", DataTypeEnum.tString);
            t.Rows.Add(1);
            foreach (var id in ids)
                t.SetValue(0, id, 0L);
            t.SetValue(0, "Activity_Remarks", body);
            return new Activity(new Row(t));
        }

        [Fact]
        public void RtfAndHtmlBodiesBecomePlainText()
        {
            var converter = new ActivityBodyConverter<Activity> { IsPlainText = true };

            // Bold markup is dropped in both formats. The results are trimmed, so only the text
            // itself is compared.
            Assert.Equal("Call Tom back", converter.ExtractBody(WithBody(@"{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0 Call Tom \b back\b0\par}")).Trim());
            Assert.Equal("Call Tom back", converter.ExtractBody(WithBody("<html><body><p>Call Tom <b>back</b></p></body></html>")).Trim());
        }
    }
}
