/*
 * Wraps a DateTime so XmlSerializer reads and writes it as xs:dateTime through IXmlSerializable.
 * Implicit conversions in both directions let callers assign a DateTime directly, and ReadXml
 * reads its text through Parse.
 */
using System;
using System.Globalization;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace Nortavex.Business.Finance.Messages
{
    /// <summary>
    /// An ISO 8601 date and time (xs:dateTime) in ISO 20022 messages. Read with or without a
    /// zone; a value with a zone is turned into local time. Written without a zone.
    /// </summary>
    public class Iso8601DateTime : IXmlSerializable
    {
        /// <summary>
        /// There is no fraction and no zone, so written values lose their milliseconds and their
        /// DateTimeKind; a UTC value is written as its UTC clock time without a Z.
        /// </summary>
        private const string Format = "yyyy-MM-ddTHH:mm:ss";

        public Iso8601DateTime()
        {
        }

        public Iso8601DateTime(DateTime value)
        {
            Value = value;
        }

        public DateTime Value { get; set; }

        public static implicit operator DateTime(Iso8601DateTime value)
        {
            return value.Value;
        }

        public static implicit operator Iso8601DateTime(DateTime value)
        {
            return new Iso8601DateTime(value);
        }

        public static Iso8601DateTime Parse(string text)
        {
            DateTime value = XmlConvert.ToDateTime(text.Trim(), XmlDateTimeSerializationMode.RoundtripKind);
            // RoundtripKind gives Utc for a Z suffix, Local for an offset (already shifted to
            // local time) and Unspecified when there is no zone, so only Utc needs converting for
            // each zoned value to end as local time.
            return new Iso8601DateTime(value.Kind == DateTimeKind.Utc ? value.ToLocalTime() : value);
        }

        public override string ToString()
        {
            return Value.ToString(Format, CultureInfo.InvariantCulture);
        }

        XmlSchema IXmlSerializable.GetSchema()
        {
            return null;
        }

        void IXmlSerializable.ReadXml(XmlReader reader)
        {
            Value = Parse(reader.ReadElementContentAsString()).Value;
        }

        void IXmlSerializable.WriteXml(XmlWriter writer)
        {
            writer.WriteString(ToString());
        }
    }
}
