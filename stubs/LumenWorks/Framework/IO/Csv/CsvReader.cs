// Stand-in for the LumenWorks CSV reader (no registry serves it): reads delimited records with
// quoted fields (which may hold delimiters, line breaks and escaped quotes) and comment lines.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace LumenWorks.Framework.IO.Csv
{
	public class CsvReader : IDisposable
	{
		private readonly TextReader reader;
		private readonly bool hasHeaders;
		private readonly char delimiter;
		private readonly char quote;
		private readonly char escape;
		private readonly char comment;
		// Only ValueTrimmingOptions.None is written: values keep their spaces.
		private readonly ValueTrimmingOptions trimmingOptions;
		private string[] headers;
		private int fieldCount;
		private string[] current;
		private List<string> pending;
		private bool started;
		private long recordNumber;

		/// <summary>Quotes and escapes are '"', comment lines start with '#'.</summary>
		public CsvReader(TextReader reader, bool hasHeaders, char delimiter)
			: this(reader, hasHeaders, delimiter, '"', '"', '#', ValueTrimmingOptions.None)
		{
		}

		public CsvReader(TextReader reader, bool hasHeaders, char delimiter, char quote, char escape, char comment, ValueTrimmingOptions trimmingOptions)
		{
			this.reader = reader ?? throw new ArgumentNullException(nameof(reader));
			this.hasHeaders = hasHeaders;
			this.delimiter = delimiter;
			this.quote = quote;
			this.escape = escape;
			this.comment = comment;
			this.trimmingOptions = trimmingOptions;
		}

		/// <summary>The number of fields of a record, set by the first record.</summary>
		public int FieldCount
		{
			get
			{
				Start();
				return fieldCount;
			}
		}

		public string this[int field]
		{
			get
			{
				if (current == null)
					throw new InvalidOperationException("No record has been read.");
				return current[field];
			}
		}

		/// <summary>The value of the named field (a header name) in the current record.</summary>
		public string this[string field]
		{
			get
			{
				int index = GetFieldIndex(field);
				if (index < 0)
					throw new ArgumentException($"'{field}' is not a field header.", nameof(field));
				return this[index];
			}
		}

		/// <summary>The index of the named header, or -1 when there is no such header.</summary>
		public int GetFieldIndex(string header)
		{
			Start();
			return hasHeaders ? Array.IndexOf(headers, header) : -1;
		}

		public string[] GetFieldHeaders()
		{
			Start();
			return hasHeaders ? (string[])headers.Clone() : new string[0];
		}

		public bool ReadNextRecord()
		{
			Start();
			List<string> record;
			if (pending != null)
			{
				record = pending;
				pending = null;
			}
			else
			{
				record = ReadRecord();
			}
			if (record == null)
			{
				current = null;
				return false;
			}
			recordNumber++;
			if (record.Count != fieldCount)
				throw new FormatException($"Record {recordNumber} has {record.Count} fields where {fieldCount} are expected.");
			current = record.ToArray();
			return true;
		}

		public void Dispose()
		{
			reader.Dispose();
		}

		private void Start()
		{
			if (started)
				return;
			started = true;
			var first = ReadRecord();
			fieldCount = first?.Count ?? 0;
			if (hasHeaders)
				headers = first?.ToArray() ?? new string[0];
			else
				pending = first;
		}

		/// <summary>The next record's fields, or null at the end.</summary>
		private List<string> ReadRecord()
		{
			int c;
			// Comment lines and empty lines are skipped.
			while (true)
			{
				c = reader.Peek();
				if (c < 0)
					return null;
				if (c == comment)
				{
					reader.ReadLine();
					continue;
				}
				if (c == '\r' || c == '\n')
				{
					reader.Read();
					if (c == '\r' && reader.Peek() == '\n')
						reader.Read();
					continue;
				}
				break;
			}

			var fields = new List<string>();
			var field = new StringBuilder();
			bool quoted = false, wasQuoted = false;
			while (true)
			{
				c = reader.Read();
				if (c < 0)
					break;
				char ch = (char)c;
				if (quoted)
				{
					// An escape before a quote gives a quote (with escape == quote: a doubled quote);
					// a quote alone closes the field.
					if (ch == escape && reader.Peek() == quote)
					{
						reader.Read();
						field.Append(quote);
						continue;
					}
					if (ch == quote)
					{
						quoted = false;
						continue;
					}
					field.Append(ch);
					continue;
				}
				if (ch == quote && field.Length == 0 && !wasQuoted)
				{
					quoted = true;
					wasQuoted = true;
					continue;
				}
				if (ch == delimiter)
				{
					fields.Add(field.ToString());
					field.Clear();
					wasQuoted = false;
					continue;
				}
				if (ch == '\r' || ch == '\n')
				{
					if (ch == '\r' && reader.Peek() == '\n')
						reader.Read();
					break;
				}
				field.Append(ch);
			}
			fields.Add(field.ToString());
			return fields;
		}
	}
}
