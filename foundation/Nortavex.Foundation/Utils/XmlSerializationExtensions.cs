using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace Nortavex.Utils
{
    /// <summary>
    /// XML text of objects through <see cref="XmlSerializer"/> (the type's Xml* attributes decide
    /// the element names), and back.
    /// </summary>
    public static class XmlSerializationExtensions
    {
        /// <summary>
        /// The XML text of <paramref name="source"/>; with <paramref name="indent"/> one element
        /// a line, indented. Null stays null.
        /// </summary>
        public static string Serialize(this object source, bool indent = false)
        {
            if (source == null)
            {
                return null;
            }

            var serializer = new XmlSerializer(source.GetType());
            var settings = new XmlWriterSettings { Indent = indent, Encoding = new UTF8Encoding(false) };
            using (var stream = new MemoryStream())
            {
                using (var writer = XmlWriter.Create(stream, settings))
                {
                    serializer.Serialize(writer, source);
                }

                return new UTF8Encoding(false).GetString(stream.ToArray());
            }
        }

        /// <summary>
        /// Reads <typeparamref name="T"/> from its XML text. Null or blank text gives default.
        /// </summary>
        public static T Deserialize<T>(this string xml)
        {
            if (string.IsNullOrWhiteSpace(xml))
            {
                return default(T);
            }

            var serializer = new XmlSerializer(typeof(T));
            using (var reader = new StringReader(xml))
            {
                return (T)serializer.Deserialize(reader);
            }
        }
    }
}
