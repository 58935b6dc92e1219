/*
 * Converts a CSV stream held in memory into the base class's XML document, writing one header
 * element and then one item element per record. The constructor reads the separator, text
 * qualifier, escape, comment and header-row options from the conversion configuration element and
 * falls back to defaults for missing ones. AddSpecificConfigurationSettings writes the same values
 * back under the same element names. SetInputData must supply a MemoryStream before each Convert,
 * and ExecuteConvert consumes that stream and then clears it. Column names found in the first
 * block stay in m_Headers, so later blocks reuse them.
 */
namespace Nortavex.Connectivity.DataImport
{
    using System;
    using System.IO;
    using System.Linq;
    using System.Xml.Linq;
    using LumenWorks.Framework.IO.Csv;

    public class CSVConversion : Conversion
    {
        private const string SeparatorCharConfigurationElementName = "Separator";
        private const string TextQualifierCharConfigurationElementName = "TextQualifier";
        private const string EscapeCharConfigurationElementName = "Escape";
        private const string CommentCharConfigurationElementName = "Comment";
        private const string ColumnNamesInFirstRowConfigurationElementName = "ColumnNamesInFirstRow";

        /// <summary>
        /// Holds the current input block. Null means there is nothing to convert, and
        /// ExecuteConvert sets it back to null after a full pass.
        /// </summary>
        protected MemoryStream m_File;

        public CSVConversion(DataImportConfig config) : base(config)
        {
            // Defaults apply only when an element is absent: ';' separator, '"' qualifier, '\\'
            // escape, '#' comment and a header row expected. A present but empty or
            // multi-character value throws instead.
            Separator = GetCharFromConfiguration(config.ConversionElement, SeparatorCharConfigurationElementName, ';');
            TextQualifier = GetCharFromConfiguration(config.ConversionElement, TextQualifierCharConfigurationElementName, '"');
            Escape = GetCharFromConfiguration(config.ConversionElement, EscapeCharConfigurationElementName, '\\');
            Comment = GetCharFromConfiguration(config.ConversionElement, CommentCharConfigurationElementName, '#');
            ColumnNamesInFirstRow = GetBooleanFromConfiguration(config.ConversionElement, ColumnNamesInFirstRowConfigurationElementName, true);
        }

        public char Separator { get; }

        public char TextQualifier { get; }

        public char Escape { get; }

        public char Comment { get; }

        public bool ColumnNamesInFirstRow { get; }

        /// <summary>
        /// Returns the single character of the named child element. A missing element yields
        /// defaultValue, and an empty value throws. A longer value also throws: for example, ";;"
        /// has length 2 and is rejected.
        /// </summary>
        protected char GetCharFromConfiguration(XElement conversionElement, string elementName, char defaultValue)
        {
            var element = conversionElement.Element(elementName);
            if (element == null)
            {
                return defaultValue;
            }

            if (string.IsNullOrEmpty(element.Value))
            {
                throw new ArgumentException(string.Format("CSV {0} should not be empty", elementName));
            }

            // It is important to not trim the value, since it may be a space, and space should accepted as separator

            if (element.Value.Length != 1)
            {
                throw new ArgumentException(string.Format("CSV {0} should be a single char. [{1}] is an invalid value", elementName, element.Value));
            }

            return element.Value[0];
        }

        /// <summary>
        /// Uses bool.TryParse, so "true" or "False" in any letter case is accepted, while "1" or
        /// "yes" throws. A missing element yields the default.
        /// </summary>
        protected bool GetBooleanFromConfiguration(XElement conversionElement, string elementName, bool defaultValue)
        {
            var element = conversionElement.Element(elementName);
            if (element == null)
            {
                return defaultValue;
            }

            if (bool.TryParse(element.Value, out var elementValue))
            {
                return elementValue;
            }
            throw new ArgumentException("Wrong value of the configuration element [" + elementName + "]. [" + element.Value + "] cannot be parsed to a boolean");
        }

        /// <summary>
        /// Unlike the char and bool readers, this returns an empty element as the empty string
        /// rather than rejecting it.
        /// </summary>
        protected string GetStringFromConfiguration(XElement conversionElement, string elementName, string defaultValue)
        {
            var element = conversionElement.Element(elementName);
            return element == null ? defaultValue : element.Value;
        }

        protected override void AddSpecificConfigurationSettings(XElement conversionElement)
        {
            // Uses the same element names the constructor reads, so the emitted XML reproduces
            // these settings when read back.
            conversionElement.Add(new XElement(SeparatorCharConfigurationElementName, Separator));
            conversionElement.Add(new XElement(TextQualifierCharConfigurationElementName, TextQualifier));
            conversionElement.Add(new XElement(EscapeCharConfigurationElementName, Escape));
            conversionElement.Add(new XElement(CommentCharConfigurationElementName, Comment));
            conversionElement.Add(new XElement(ColumnNamesInFirstRowConfigurationElementName, ColumnNamesInFirstRow));
        }

        public override void SetInputData(object data)
        {
            m_File = data as MemoryStream;
        }

        protected override bool ExecuteConvert()
        {
            // Returning false makes DataImport skip the gateway for this block.
            if (m_File == null)
            {
                return false;
            }

            _OnProgress(0, "Data conversion");

            var index = 0;
            // Only the first block of a file starts with the header row; later blocks hold data
            // rows only.
            using (var reader = new CsvReader(new StreamReader(m_File), ColumnNamesInFirstRow && m_Headers == null, Separator, TextQualifier, Escape, Comment, ValueTrimmingOptions.None))
            {
                // A stream that yields zero fields ends the conversion with an exception rather
                // than a false result.
                if (reader.FieldCount == 0)
                {
                    throw new ArgumentException("Data source is empty, field count zero");
                }

                if (m_Headers == null)
                {
                    // Headers come from the first row when configured. Otherwise names are
                    // generated and zero-padded to three digits: 3 fields give Column001,
                    // Column002 and Column003.
                    if (ColumnNamesInFirstRow)
                    {
                        AddHeader(reader.GetFieldHeaders());
                    }
                    else
                    {
                        var h = Enumerable.Range(1, reader.FieldCount).Select(i => string.Format("Column{0:000}", i)).ToArray();
                        AddHeader(h);
                    }
                }
                // Runs for every block, so each block's fresh XML document starts with the same
                // header element.
                WriteHeader();
                var dataLength = 0.0;
                while (reader.ReadNextRecord())
                {
                    if (Canceled)
                    {
                        _OnAction(this, "Conversion is canceled");
                        return false;
                    }

                    // A new array is needed per record because AddItem keeps the reference instead
                    // of copying it.
                    var items = new string[reader.FieldCount];
                    for (var j = 0; j < reader.FieldCount; j++)
                    {
                        items[j] = reader[j];
                        // Progress compares twice the character count against the stream's byte
                        // length. For example, 5,000 characters read from a 20,000-byte stream
                        // report 50 percent, so the figure is only approximate.
                        dataLength += items[j].Length * 2; //like 2 byte encoding
                    }

                    AddItem(items);
                    WriteItem();
                    // Progress fires on records 0, 100, 200 and so on.
                    if ((index % 100) == 0)
                    {
                        _OnProgress(dataLength / m_File.Length * 100, "Convert");
                    }

                    index = index + 1;
                }
            }

            m_File = null; //try to free the occupied memory

            // Returns true only when at least one data record was written; a block holding only a
            // header row yields false and is not imported.
            return (index > 0);
        }
    }
}
