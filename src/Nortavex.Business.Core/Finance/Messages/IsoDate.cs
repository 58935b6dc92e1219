/*
 * Wraps a DateTime so XmlSerializer reads and writes it as xs:date through IXmlSerializable.
 * Implicit conversions work in both directions, and ReadXml reads its text through Parse.
 */
using System;
using System.Globalization;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace Nortavex.Business.Finance.Messages
{
    /// <summary>
    /// An ISO 8601 date (xs:date, yyyy-MM-dd) in ISO 20022 messages. A zone suffix on reading is
    /// ignored, since a date has no time to shift.
    /// </summary>
    public class IsoDate : IXmlSerializable
    {
        private const string Format = "yyyy-MM-dd";

        public IsoDate()
        {
        }

        public IsoDate(DateTime value)
        {
            // .Date keeps only the day, so a DateTime with a time becomes midnight; setting Value
            // directly keeps the time, though ToString still writes only the day.
            Value = value.Date;
        }

        public DateTime Value { get; set; }

        public static implicit operator DateTime(IsoDate value)
        {
            return value.Value;
        }

        public static implicit operator IsoDate(DateTime value)
        {
            return new IsoDate(value);
        }

        public static IsoDate Parse(string text)
        {
            text = text.Trim();
            // Only the first ten characters are parsed, which cuts off a suffix such as Z or
            // +02:00. Math.Min keeps Substring from throwing on shorter text, which ParseExact
            // then rejects with a FormatException.
            return new IsoDate(DateTime.ParseExact(text.Substring(0, Math.Min(10, text.Length)), Format, CultureInfo.InvariantCulture));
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
